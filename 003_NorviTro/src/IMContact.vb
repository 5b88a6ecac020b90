Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

<ComClass()> _
<ComVisible(True)> _
<ProgId("IMContact_NET.IMContact")> _
Public Class IMContact
    ''' <summary>
    ''' myContact does the real work; nearly every member forwards to it, so SetContact must run
    ''' before any other member is used, and nothing here may be used after CleanUp sets it to
    ''' Nothing.
    ''' </summary>
    Private myContact As _IMContactInterface
    ''' <summary>
    ''' Local view of this contact's group membership, keyed by group name. A group with a null name
    ''' is stored under "" because Dictionary keys cannot be null.
    ''' </summary>
    Private myGroups As New Dictionary(Of String, IMGroup)
    ''' <summary>
    ''' Set by CleanUp so that group callbacks arriving during teardown leave myGroups alone.
    ''' </summary>
    Private bCleaning As Boolean

    'Current Status Text
    Friend mStatusText As String

    Friend mDisplayPictureType As DisplayPictureType = NorviTro.DisplayPictureType.None
    Friend mDisplayPictureLocation As String
    Friend mGroupChatSupported As Boolean = False

    ''' <summary>
    ''' Sets the current status for this contact. Do not use this to change the user status (contact your server distributor for more information).
    ''' </summary>
    ''' <value>IMContactStatus</value>
    ''' <remarks></remarks>
    Friend WriteOnly Property iStatus() As IMContactStatus
        Set(ByVal value As IMContactStatus)
            myContact.Status = value
        End Set
    End Property

    Friend Sub SetStatusText(ByVal stat As String)
        mStatusText = stat
    End Sub

    Friend Sub SetContact(ByVal ctc As _IMContactInterface)
        myContact = ctc
    End Sub

    ''' <summary>The display name is used for display purposes. Display names are not unique.</summary>
    ''' <remarks></remarks>
    Public Property DisplayName() As String
        Get
            Return myContact.DisplayName
        End Get
        Set(ByVal value As String)
            myContact.DisplayName = value
        End Set
    End Property

    ''' <summary>The contact's email. This can be null, empty or invalid e-mail. You should use <c>Username</c> instead.</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Email() As String
        Get
            Return myContact.Email
        End Get
    End Property

    ''' <summary>The contact's first name.</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FirstName() As String
        Get
            Return myContact.FirstName
        End Get
    End Property

    ''' <summary>The unique id of this contact</summary>
    Public ReadOnly Property id() As Integer
        Get
            Return myContact.id
        End Get
    End Property

    ''' <summary>
    ''' True when the contact is in <c>IMApps.AllContacts</c>
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property InAllContacts() As Boolean
        Get
            Return myContact.InAllContacts
        End Get
    End Property


    ''' <summary>
    ''' True if this contact is in the HisContacts list.
    ''' HisContacts list contains all the people that have added you to their contacts list.
    ''' PendingAuthorization is TRUE if and only if this list if true. If not, you will be in the MyContacts list.
    ''' </summary>
    Public ReadOnly Property InHisContacts() As Boolean
        Get
            Return myContact.InHisContacts
        End Get
    End Property

    ''' <summary>
    ''' True if this contact is in the HisContacts list.
    ''' HisContacts list contains all the people that have added you to their contacts list.
    ''' InHisContacts must be TRUE in order to be TRUE.
    ''' </summary>
    Public ReadOnly Property PendingAuthorization() As Boolean
        Get
            Return myContact.PendingAuthorization
        End Get
    End Property

    ''' <summary>
    ''' True when the contact is in <c>IMApps.MyContacts</c>. This does not mean that you can send messages to the contact.
    ''' iStatus has to returns something different than Offline, NotOnList or PendingAuthorization.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property InMyContacts() As Boolean
        Get
            Return myContact.InMyContacts
        End Get
    End Property

    ''' <summary>The contact's last name.</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property LastName() As String
        Get
            Return myContact.LastName
        End Get
    End Property

    ''' <summary>Returns whether the group chat features are supported according to the user in the current network</summary>
    Public ReadOnly Property GroupChatSupported() As Boolean
        Get
            Return mGroupChatSupported
        End Get
    End Property

    ''' <summary>Returns the type of network the contact belongs.</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property NetworkType() As IMNetworkType
        Get
            Return myContact.NetworkType
        End Get
    End Property

    ''' <summary>Parent <c>IMApp</c> of this contact.</summary>
    Public ReadOnly Property ParentApp() As IMApp
        Get
            Return myContact.ParentApp
        End Get
    End Property

    ''' <summary>Contact's current Status</summary>
    Public ReadOnly Property Status() As IMContactStatus
        Get
            Return myContact.Status
        End Get
    End Property

    ''' <summary>
    ''' Going offline also clears group chat support, so GroupChatSupported reads False until it is
    ''' set again. The iStatus setter writes the status without this reset.
    ''' </summary>
    Friend Sub SetStatus(ByVal pStatus As IMContactStatus)
        If pStatus = IMContactStatus.IMContactStatusOffline Then
            mGroupChatSupported = False
        End If
        myContact.Status = pStatus
    End Sub

    ''' <summary>Represents the contact's Username. For Yahoo contacts it will not contain the e-mail domain.</summary>
    Public ReadOnly Property Username() As String
        Get
            Return myContact.Username
        End Get
    End Property

    ''' <summary>
    ''' Represents the contact's Status Text
    ''' Unless stated explicitly the Library will send a StatusText event as soon the contact is setup.
    ''' </summary>
    Public ReadOnly Property StatusText() As String
        Get
            Return mStatusText
        End Get
    End Property

    ''' <summary>
    ''' Define if contact is a bot or can auto respond
    ''' </summary>
    Public ReadOnly Property IsAutomaticContact() As Boolean
        Get
            Return myContact.IsAutomaticContact
        End Get
    End Property

    ''' <summary>
    ''' Sends arbitrary data for the given contact.
    ''' The application will be notified when the remote contact acknowledge the data.
    ''' </summary>
    ''' <param name="Name">A string representing the data name. Name must be less than 255 characters.</param>
    ''' <param name="Data">Optional. Data that will be sent to the contact. It must be convertible to string.</param>
    ''' <param name="Store">Optional. When true the data will be stored so it can be sent later to the same contact.</param>
    Public Sub SendData(ByVal Name As String, Optional ByVal Data As Object = Nothing, Optional ByVal Store As Boolean = False)
        ValidateAction()
        myContact.SendData(Name, Data, Store)
    End Sub

    ''' <summary>
    ''' Sends a file specified by <paramref name="filePath"/> to the contact based on the network type. File Transfer will only work if the contact is in MyContacts.
    ''' </summary>
    ''' <param name="filePath">The path to the file to send</param>
    ''' <returns>An IMFileTransfer object that can be used to monitor the progress of the file transfer</returns>
    Public Function SendFile(ByVal filePath As String) As IMFileTransfer
        ValidateAction()
        Return myContact.SendFile(filePath)
    End Function

    ''' <summary>Sends Is Typing notification to the contact based on network type. </summary>
    Public Sub SendIsTyping(ByVal IsTyping As Boolean)
        ValidateAction()
        myContact.SendIsTyping(IsTyping)
    End Sub

    ''' <summary>Sends a message to the contact if the contact's ParentApp's PublicNetworks property allows it</summary>
    Public Sub SendMessage(ByVal Message As String)
        ' ValidateAction runs first, so an incomplete contact list throws before any policy check.
        ' Contacts in MyContacts and contacts on the private network skip the policy. Others may
        ' chat only when the public network policy is neither AddAndChatRestricted nor Disabled.
        ValidateAction()
        If InMyContacts Then
            myContact.SendMessage(Message)
        Else
            If NetworkType = IMNetworkType.IMNetworkTypePrivate Then
                myContact.SendMessage(Message)
                Exit Sub
            End If
            ' Both comparisons are always evaluated because And does not short-circuit. That is
            ' harmless here because neither has side effects.
            Dim p As PublicNetworkAccountPolicy = myContact.ParentApp.iConnectedPolicy.PublicNetwork(NetworkType)
            If (p <> PublicNetworkAccountPolicy.AddAndChatRestricted) And _
                (p <> PublicNetworkAccountPolicy.Disabled) Then
                myContact.SendMessage(Message)
            Else
                ' ErrorNetworkPolicy fills LastError and LastErrorMsg on the parent app, and
                ' Err.Raise then throws them. It must run first or the raised error would be
                ' stale.
                myContact.ParentApp.ErrorNetworkPolicy()
                Err.Raise(myContact.ParentApp.LastError, , myContact.ParentApp.LastErrorMsg)
            End If
        End If
    End Sub

    'Initializes the contact from the proxy
    Friend Sub InitContact(ByRef ID2 As Integer, ByRef Params As String)
        myContact.InitContact(ID2, Params)
    End Sub
    Friend Sub InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte)
        myContact.InitContactFromSearch(id, Username, Nick, Nombre, Apellido, Email, Sexo, Pais, Edad, Flag)
    End Sub

    Friend Sub Authorize()
        myContact.Authorize(True)
    End Sub

    ''' <summary>
    ''' Returns true if the Contact is a member of <paramref name="GroupName"/> 
    ''' The Result will only make sense if <c>IMApp.RequestGroupLists</c> is
    ''' implemented for the protocol of this contact, it is in any other case it
    ''' will always return false. Groups can be requested with <c>IMApp.RequestGroupLists</c>.
    ''' Groups will be populated one by one as the information is available through private callbacks.
    ''' </summary>
    Public Function InGroup(ByVal GroupName As String) As Boolean
        Return myContact.InGroup(GroupName)
    End Function


    ''' <summary>
    ''' Returns the IMGroups collection of the group names to which this contact belongs.
    ''' The Result will only make sense if <c>IMApp.RequestGroupLists</c> is implemented
    ''' for the protocol of this contact, it is in any other case it
    ''' will always return an empty collection. Groups can be requested with <c>IMApp.RequestGroupLists</c>.
    ''' Groups will be populated one by one as the information is available through private callbacks.
    ''' </summary>
    Public Function ParentGroups() As IMGroups
        ' Returns a new snapshot, so changes to membership after this call are not reflected in
        ' the returned collection.
        Dim GroupList As New List(Of IMGroup)
        For Each grp As IMGroup In myGroups.Values
            GroupList.Add(grp)
        Next
        Dim IMGs As New IMGroups
        IMGs.SetCollection(GroupList)
        Return IMGs
    End Function

    ''' <summary>
    ''' Requests the contact to be added to a given list.
    ''' Depending on the network you can have some contacts that don't have a list.
    ''' For example the listed contact from MSN is not an actual list, but it is just
    ''' a generic group. You can only have one contact list. Therefore calling addcontact
    ''' on MSN with two different groups does nothing. If you use a group not listed
    ''' on your contact list on MSN, RemoveFromGroup will work to remove a contact,
    ''' In such case it will not work for Yahoo for instance, since the group not listed
    ''' is actually a real list.
    ''' </summary>
    ''' <param name="GroupName">Optional. Name of a preexisting group in the remote contact list.</param>
    Public Sub AddContact(Optional ByVal GroupName As String = "")
        ValidateAction()
        myContact.AddContact(GroupName)
    End Sub

    ''' <summary>
    ''' Requests the contact to be added to a new group.
    ''' Depending on the network you can have some contacts that don't have a list.
    ''' For example the MSN list does not allow you to add to have more than one list
    ''' calling CopyToGroup on MSN will throw an error.
    ''' </summary>
    ''' <param name="GroupName">Name of a preexisting group in the remote contact list.</param>
    Public Sub CopyToGroup(ByVal GroupName As String)
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} IMContact.CopyToGroup {1}", myContact.ParentApp.cRef.ToString, GroupName)
        ValidateAction()
        myContact.CopyToGroup(GroupName)
    End Sub

    ''' <summary>
    ''' Requests the contact to be moved to a new group.
    ''' Depending on the network you can have some contacts that don't have a list.
    ''' For example the MSN contact lists does not use groups features.
    ''' Calling RemoveFromGroup on MSN will remove the contact from All groups, Similarly calling it
    ''' MoveFromGroup will remove the contact from All groups and will only add it ToGroup.
    ''' </summary>
    ''' <param name="GroupName">Name of the new group.</param>
    ''' <param name="szFromGroup">Optional. Name of a preexisting group in the remote contact list. By default AllGroups is passed and it means the contact will be removed from All Groups to which it belonged.</param>
    Public Sub MoveToGroup(ByVal GroupName As String, Optional ByVal szFromGroup As String = " AllGroups ")
        ' Order matters. The call fails if the contact is already in the target group, or if a
        ' named source group is unknown or does not hold the contact. The group is then obtained,
        ' the remote move is sent, and the contact is taken out of the source group locally before
        ' it is put into the target.
        ValidateAction()
        If myGroups.ContainsKey(GroupName) Then
            myContact.ParentApp.ErrorUserAlreadyInMyList()
            Err.Raise(myContact.ParentApp.LastError, , myContact.ParentApp.LastErrorMsg)
        End If
        If szFromGroup <> " AllGroups " Then
            If Not myContact.ParentApp.VerifyInGroupOrRaiseError(Me, szFromGroup) Then Exit Sub
        End If

        Dim G As IMGroup = myContact.ParentApp.AddGroup(GroupName)

        myContact.MoveToGroup((GroupName), (szFromGroup))

        ' " AllGroups ", with its surrounding spaces, is the sentinel for every group. It must
        ' match the default parameter value exactly.
        If szFromGroup = " AllGroups " Then
            RemoveFromAllMyGroups()
        Else
            Dim FromGroup As IMGroup = myContact.ParentApp.GetGroup(szFromGroup)
            FromGroup.RemoveContact(Me)
        End If

        ' A group id of 0 means the group does not exist remotely yet. The contact is then parked
        ' as pending on that group rather than added locally.
        If G.id <> 0 Then
            myContact.ParentApp.AddContactToGroupLocal(Me, GroupName)
        Else
            G.AddPendingContact(Me)
        End If
        G = Nothing
    End Sub

    ''' <summary>
    ''' Removes the contact from a given group.
    ''' Depending on the network you can have some contacts that don't have a list.
    ''' For example the MSN contact list does not use group features.
    ''' Calling RemoveFromGroup on MSN will remove the contact from All groups, Similarly calling it
    ''' with other as GroupName will remove the contact from the list giving by other. If no group
    ''' information is necessary the contact will remove the contact from its entire list.
    ''' </summary>
    ''' <param name="GroupName">Optional. Name of a preexisting group in the remote contact list. By default AllGroups is passed and it means the contact will be removed from All Groups to which it belonged.</param>
    Public Sub RemoveContact(Optional ByVal GroupName As String = " AllGroups ")
        ValidateAction()
        Dim App As IMApp = myContact.ParentApp
        If App Is Nothing Then
            Debug.Assert(False, "")
            Exit Sub
        End If

        ' When the sentinel is passed, each group removal is also sent remotely (bCallback =
        ' True), and the contact leaves MyContacts. Jabber contacts also get one all-groups
        ' removal request.
        If GroupName = " AllGroups " Then
            RemoveFromAllMyGroups(True)
            App.MyContacts.Remove(myContact, myContact.NetworkType)
            If NetworkType = IMNetworkType.IMNetworkTypeJabber Then
                myContact.RemoveContact(" AllGroups ")
            End If
        Else
            ' When this returns False, the error has already been reported by the app and nothing
            ' is removed.
            If Not App.VerifyInGroupOrRaiseError(Me, GroupName) Then Exit Sub

            Dim G As IMGroup
            G = App.GetGroup(GroupName)
            If G IsNot Nothing Then
                G.RemoveContact(Me)
            End If
            G = Nothing
            ' A contact left with no groups is dropped from MyContacts. Removing it from one group
            ' while it remains in others keeps it there.
            If myGroups.Count = 0 Then
                App.MyContacts.Remove(myContact, myContact.NetworkType)
            End If
            myContact.RemoveContact(GroupName)
        End If
        App = Nothing
    End Sub

    ''' <summary>
    ''' Removes the contact from the HisContacts List
    ''' This is useful to prevent the user from trying to add this contact again to his MyContacts list.
    ''' You can receive HisContacts notifications calling <c>IMApp.RequestHisContactsNotifications</c>
    ''' </summary>
    Public Sub RemoveFromHisContacts()
        ValidateAction()
        myContact.RemoveFromHisContacts()
    End Sub

    ''' <summary>
    ''' Forces an update on the contact's information. 
    ''' Unless explicitly stated, this will have no effect. Please contact your distributor for more information if you require to use this method.
    ''' </summary>
    Public Sub UpdateContactInfo()
        myContact.UpdateContactInfo()
    End Sub

    ''' <summary>
    ''' Attempts to set up a voice chat with the contact. On repsonse, the application
    ''' will be notified a proxy and session parameters.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function VoiceChat() As String
        ValidateAction()
        Return myContact.VoiceChat()
    End Function

    ''' <summary>
    ''' Attempts to set up a video chat with the contact. On repsonse, the application
    ''' will be notified a proxy and session parameters.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function VideoChat() As String
        ValidateAction()
        Return myContact.VideoChat()
    End Function

    ''' <summary>
    ''' Creates a chat from the current chat to populate it with one more contact. RoomID is the room id of the current chat, this function will cause the contact to receive an invitation and eventually enter the chat.
    ''' </summary>
    Public Function MultiPersonChat(ByVal RoomID As Integer) As String
        ValidateAction()
        Return myContact.MultiChat(RoomID)
    End Function

    Friend Function GetIMCI() As _IMContactInterface
        Return myContact
    End Function

    ''' <summary>Accepts an Authorization Request received from the RequestHisContacts event</summary>
    Public Sub AuthorizationRequestAccept()
        myContact.Authorize(True)
    End Sub

    ''' <summary>Denies an Authorization Request received from the RequestHisContacts event</summary>
    Public Sub AuthorizationRequestDeny()
        myContact.Authorize(False)
    End Sub

    ''' <summary>
    ''' bCallback True also asks the remote side to drop the contact from each group by name. False
    ''' only updates local state.
    ''' </summary>
    Friend Sub RemoveFromAllMyGroups(Optional ByVal bCallback As Boolean = False)
        If Not myGroups Is Nothing Then
            ' The groups are copied out first so the loop never enumerates myGroups itself.
            ' RemoveFromGroup removes entries from that dictionary.
            Dim lGroups As New List(Of IMGroup)
            For Each grp As IMGroup In myGroups.Values
                lGroups.Add(grp)
            Next
            For count As Integer = 0 To lGroups.Count - 1
                lGroups(count).RemoveContact(Me)
                If bCallback Then myContact.RemoveContact((lGroups(count).GroupName))
            Next
        End If
    End Sub

    ''' <summary>
    ''' bCleaning is set before anything else so that AddToGroup and RemoveFromGroup become no-ops
    ''' while groups release this contact. myGroups is cleared last.
    ''' </summary>
    Friend Sub CleanUp()
        bCleaning = True
        RemoveFromAllMyGroups()
        If Not myContact Is Nothing Then
            If Not myContact.ParentApp Is Nothing Then
                myContact.ParentApp.MyContacts.Remove(Me.myContact, myContact.NetworkType)
                myContact.ParentApp.AllContacts.Remove(Me.myContact, myContact.NetworkType)
            End If
            myContact.CleanUp()
        End If
        myGroups = Nothing
        myContact = Nothing
    End Sub

    Friend Sub RemoveFromGroup(ByRef grp As IMGroup)
        If Not bCleaning Then
            If grp.GroupName Is Nothing Then
                myGroups.Remove("")
            Else
                myGroups.Remove(grp.GroupName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A duplicate name replaces the stored group instead of throwing.
    ''' </summary>
    Friend Sub AddToGroup(ByRef grp As IMGroup)
        If Not bCleaning Then
            If grp.GroupName Is Nothing Then
                If Not myGroups.ContainsKey("") Then
                    myGroups.Add("", grp)
                Else
                    myGroups.Item("") = grp
                End If
            Else
                If Not myGroups.ContainsKey(grp.GroupName) Then
                    myGroups.Add(grp.GroupName, grp)
                Else
                    myGroups.Item(grp.GroupName) = grp
                End If
            End If
        End If
    End Sub

    Friend Sub New()
        mStatusText = ""
    End Sub

    ''' <summary>
    ''' Every outbound action calls this check. It throws InvalidOperationException until the
    ''' contact list of the contact's network is complete. Network types not listed here pass
    ''' unchecked. UpdateContactInfo and the Authorize methods do not call it.
    ''' </summary>
    Private Sub ValidateAction()

        Select Case NetworkType

            Case IMNetworkType.IMNetworkTypeAOLICQ
                If Not ParentApp.AimListCompleted Then
                    Throw New InvalidOperationException("You cannot perform this action before the contact list is completed")
                End If

            Case IMNetworkType.IMNetworkTypeJabber
                If Not ParentApp.JabListCompleted Then
                    Throw New InvalidOperationException("You cannot perform this action before the contact list is completed")
                End If

            Case IMNetworkType.IMNetworkTypeMsn
                If Not ParentApp.MsnListCompleted Then
                    Throw New InvalidOperationException("You cannot perform this action before the contact list is completed")
                End If

            Case IMNetworkType.IMNetworkTypePrivate
                If Not ParentApp.IntListCompleted Then
                    Throw New InvalidOperationException("You cannot perform this action before the contact list is completed")
                End If

            Case IMNetworkType.IMNetworkTypeSms
                If Not ParentApp.SmsListCompleted Then
                    Throw New InvalidOperationException("You cannot perform this action before the contact list is completed")
                End If

            Case IMNetworkType.IMNetworkTypeYHO
                If Not ParentApp.YhoListCompleted Then
                    Throw New InvalidOperationException("You cannot perform this action before the contact list is completed")
                End If
            Case Else

        End Select

    End Sub

    ''' <summary>Indicates the type of display picture that is set for the current display picture</summary>
    Public ReadOnly Property DisplayPictureType() As DisplayPictureType
        Get
            Return mDisplayPictureType
        End Get
    End Property

    ''' <summary>Returns the location of the contact's current display picture.</summary>
    Public ReadOnly Property DisplayPicture() As String
        Get
            Return mDisplayPictureLocation
        End Get
    End Property

End Class

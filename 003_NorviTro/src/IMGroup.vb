' Models a contact group exposed to COM. Members are held in two dictionaries, one keyed by
' network type plus username and one by network type plus id, with a separate pending collection
' for contacts not yet placed. Renames and deletions are checked here and then passed to the
' owning IMApp, so Parent must be set first. AddContact, RemoveContact and SetGroupName keep each
' contact's own group list in step. SetMSNID and ProcessPendingContacts each drain the pending
' collection, moving some contacts on and keeping the rest. IMGroups wraps a list of groups and
' finds one by name without regard to case.
Imports System.Runtime.InteropServices

<ComClass(), ComVisible(True), ProgId("IMGroup_NET.IMGroup")> _
Public Class IMGroup

	Private szGroupName As String
	''' <summary>
	''' Keys are the network type's numeric value, a colon and the username; a contact whose type
	''' has value 1 and username "bob" is stored under "1:bob".
	''' </summary>
	Private AllUsers As Dictionary(Of String, IMContact)
	''' <summary>
	''' Same key form as AllUsers but with the contact id, so the same contact appears once in each
	''' dictionary.
	''' </summary>
	Private AllUsersById As Dictionary(Of String, IMContact)
	Private pendingUsers As IMContacts
       Private MyApp As IMApp
       Private iID As Integer
       Private msnId As Integer
       Private IsDeleted As Boolean
       Private bIsRenamed As Boolean

       Friend Property deleted() As Boolean
           Get
               Return IsDeleted
           End Get
           Set(ByVal Value As Boolean)
               IsDeleted = Value
           End Set
       End Property

	''' <summary>
	''' Replaces both member dictionaries but leaves the pending collection as it is.
	''' </summary>
	Friend Sub InitCollections()
		AllUsers = New Dictionary(Of String, IMContact)
		AllUsersById = New Dictionary(Of String, IMContact)
	End Sub

       <Obsolete("IMGroup.contacts has been deprecated. Pleaseinvestigate the use of IMGroup as a collection directly instead.")> _
       Public ReadOnly Property contacts() As List(Of IMContact)
           Get
               ' A new list is built on each read, so adding to or removing from it does not
               ' change the group.
               Dim ctmp As List(Of IMContact) = New List(Of IMContact)
               Dim cCont As IMContact

               For Each cCont In AllUsers.Values
                   ctmp.Add(cCont)
               Next

               Return ctmp
           End Get
       End Property

       Public ReadOnly Property id() As Integer
           Get
               Return iID
           End Get
       End Property

       Friend Sub SetID(ByVal pID As Integer)
           iID = pID
       End Sub

	Friend WriteOnly Property Parent() As IMApp
		Set(ByVal Value As IMApp)
			MyApp = Value
			' pendingUsers must already exist here; the constructor creates it.
			pendingUsers.Parent = MyApp
		End Set
	End Property

	Public ReadOnly Property ParentApp() As IMApp
		Get
			Return MyApp
		End Get
	End Property

	Public Property GroupName() As String
		Get
			Return szGroupName
		End Get
		Set(ByVal Value As String)
               ' The same name is no rename: a ByRef argument writes the name back on return.
               If Value = szGroupName Then Exit Property
               If Not (MyApp Is Nothing) Then
                   ' A group whose id matches the app's PersonasRoot can't be renamed unless that
                   ' id is 0; the same check guards DeleteGroup.
                   If iID = MyApp.PersonasRoot And iID <> 0 Then
                       MyApp.ErrorInvalidCall()
                       Err.Raise(MyApp.LastError, , MyApp.LastErrorMsg)
                       Exit Property
                   End If

                   ' Another group that already has the target name blocks the rename.
                   If Not MyApp.GetGroup(Value) Is Nothing Then
                       MyApp.ErrorInvalidCall()
                       Err.Raise(MyApp.LastError, , MyApp.LastErrorMsg)
                       Exit Property
                   End If
               End If

               MyApp.RenameFolder(szGroupName, Value)
           End Set
       End Property

       Friend Function GetMSNID() As Integer
           Return msnId
       End Function

	Friend Sub SetMSNID(ByRef lId As Integer)
		Dim oldPending As IMContacts
		Dim curContact As IMContact
           Dim szGroupN As String

		' The pending collection is swapped for a fresh one before the loop, so contacts put back
		' during the loop land in the new one and the old one is not changed while it is being
		' enumerated.
		msnId = lId
		oldPending = pendingUsers
		pendingUsers = New IMContacts()
		pendingUsers.Parent = MyApp
		For Each curContact In oldPending
               If curContact.NetworkType = IMNetworkType.IMNetworkTypeMSN Then
                   ' The name is passed through a local, and writing it back goes through the
                   ' GroupName setter, which does nothing when it is unchanged and otherwise
                   ' validates and renames.
                   szGroupN = Me.GroupName
                   MyApp.AddContactToGroupLocal(curContact, szGroupN)
                   Me.GroupName = szGroupN
               Else
                   ' Contacts on other networks stay pending for a later drain.
                   pendingUsers.Add(curContact, curContact.NetworkType)
               End If

		Next
	End Sub

	Friend Sub ProcessPendingContacts()
		Dim oldPending As IMContacts
		Dim curContact As IMContact
		oldPending = pendingUsers
		pendingUsers = New IMContacts()
		pendingUsers.Parent = MyApp

		For Each curContact In oldPending
               If curContact.NetworkType = IMNetworkType.IMNetworkTypePrivate Then
                   ' A private-network contact not yet in the user's contacts is added under this
                   ' group; one already there is copied into it.
                   If Not (MyApp.IsUserInMyContacts(curContact.Username, curContact.NetworkType)) Then
                       curContact.AddContact(Me.GroupName)
                   Else
                       curContact.CopyToGroup(Me.GroupName)
                   End If
               Else
                   pendingUsers.Add(curContact, curContact.NetworkType)
               End If
		Next
	End Sub

	Public Function Count() As Integer
		Return AllUsers.Count
	End Function

	Public Overridable Function GetEnumerator() As IEnumerator
		' Enumerates contacts keyed by username; each contact appears once.
		Return AllUsers.Values.GetEnumerator
	End Function

	Friend Sub SetGroupName(ByRef NewName As String)
		Dim cCont As IMContact
		' Each contact keeps its groups by name, so its entry for this group moves to the new name.
		For Each cCont In AllUsers.Values
			cCont.RemoveFromGroup(Me)
		Next
		szGroupName = NewName
		For Each cCont In AllUsers.Values
			cCont.AddToGroup(Me)
		Next
	End Sub

	Public Sub DeleteGroup()
		Dim curContact As IMContact
		Dim lContact As List(Of IMContact)
		Dim i As Integer

           If iID = MyApp.PersonasRoot And iID <> 0 Then
               MyApp.ErrorInvalidCall()
               Err.Raise(MyApp.LastError, , MyApp.LastErrorMsg)
           Else
               lContact = New List(Of IMContact)
               For Each curContact In AllUsers.Values
                   lContact.Add(curContact)
               Next

               For i = 0 To lContact.Count - 1
                   ' The members are copied to a list first so that removals don't enumerate the
                   ' dictionary they may change.
                   lContact.Item(i).RemoveContact(szGroupName)
               Next

               MyApp.RemoveFolder(szGroupName)
           End If
       End Sub

	Friend Sub New()
		AllUsers = New Dictionary(Of String, IMContact)
		AllUsersById = New Dictionary(Of String, IMContact)
		pendingUsers = New IMContacts()
		' msnId stays -1 until SetMSNID stores a value.
		msnId = -1
	End Sub

	Friend Sub AddContact(ByRef contact As IMContact)
		' Only a contact that is new to this group gets the dictionary entries, and each
		' dictionary is checked on its own so an entry already present is not added twice;
		' AddToGroup is called either way.
		If Not AllUsers.ContainsKey(contact.NetworkType & ":" & contact.id) Then
               If Not AllUsers.ContainsKey(contact.NetworkType & ":" & contact.Username) Then
                   AllUsers.Add(contact.NetworkType & ":" & contact.Username, contact)
               End If

               If Not AllUsersById.ContainsKey(contact.NetworkType & ":" & contact.id) Then
                   AllUsersById.Add(contact.NetworkType & ":" & contact.id, contact)
               End If
           End If

           contact.AddToGroup(Me)
	End Sub

	Friend Sub AddPendingContact(ByRef contact As IMContact)
		' The pending lookup is by username and network type, so the same contact is not queued
		' twice.
		If pendingUsers.ItemIMCI(contact.Username, contact.NetworkType) Is Nothing Then
			pendingUsers.Add(contact.GetIMCI, contact.NetworkType)
               contact.AddToGroup(Me)
           End If
       End Sub

       Friend Sub RemoveContact(ByRef contact As IMContact)
           ' Membership is judged by the id key; a contact not found there is taken out of the
           ' pending collection instead. RemoveFromGroup runs in both cases.
           If AllUsersById.ContainsKey(contact.NetworkType & ":" & contact.id) Then
               AllUsers.Remove(contact.NetworkType & ":" & contact.Username)
               AllUsersById.Remove(contact.NetworkType & ":" & contact.id)
           Else
               pendingUsers.Remove(contact.GetIMCI, contact.NetworkType)
           End If

           contact.RemoveFromGroup(Me)
       End Sub

	Public Function Item(ByRef UsernameOrID As Object, Optional ByRef netType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate) As IMContact
           Dim cRes As IMContact = Nothing

           ' IMNetworkTypeAll is rejected because keys hold one network type each.
           If netType = IMNetworkType.IMNetworkTypeAll Then
               MyApp.ErrorInvalidCall()
               Err.Raise(MyApp.LastError, , MyApp.LastErrorMsg)
           Else
               Select Case VarType(UsernameOrID)
                   ' An Integer argument looks up by id and a String by username; any other type,
                   ' such as Long, matches neither case and returns Nothing. A key that is not
                   ' present makes the dictionary lookup throw KeyNotFoundException.
                   Case VariantType.Integer
                       cRes = AllUsersById.Item(netType & ":" & UsernameOrID)
                   Case VariantType.String
                       cRes = AllUsers.Item(netType & ":" & UsernameOrID)
               End Select
           End If

           Return cRes
       End Function

       Friend Function HasUser(ByRef UserID As Integer, Optional ByRef netType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate) As Boolean
           ' Checks only the id dictionary, so pending contacts are not counted.
           Return AllUsersById.ContainsKey(netType & ":" & UserID)
       End Function
End Class

   <ComClass(), ComVisible(True), ProgId("IMGroups_NET.IMGroups")> _
   Public Class IMGroups

       Friend iGroups As List(Of IMGroup)
       Private iParent As IMApp

       Public Overridable Function GetEnumerator() As IEnumerator
           Return iGroups.GetEnumerator
       End Function

       Friend Sub SetCollection(ByVal newColl As List(Of IMGroup))
           ' Keeps the given list itself, so later changes to that list show through this wrapper.
           iGroups = newColl
       End Sub

       Public Function AddGroup(ByRef GroupName As String) As IMGroup
           ' The group is created by the parent app; this collection does not add it to its own
           ' list here.
           Return ParentApp.AddGroup(GroupName)
       End Function

       Public ReadOnly Property Count() As Integer
           Get
               Return iGroups.Count
           End Get
       End Property

       Friend WriteOnly Property Parent() As IMApp
           Set(ByVal Value As IMApp)
               iParent = Value
           End Set
       End Property

       Public ReadOnly Property ParentApp() As IMApp
           Get
               Return iParent
           End Get
       End Property

       Public Function Item(ByVal GroupName As String) As IMGroup
           Dim cGroup As IMGroup = Nothing
           Dim curGroup As IMGroup

           If Not (iGroups Is Nothing) Then
               For Each curGroup In iGroups
                   ' The name is compared in lower case and the loop does not stop at a match, so
                   ' the last matching group is returned; it returns Nothing when the list is
                   ' unset or nothing matches.
                   If curGroup.GroupName.ToLower = GroupName.ToLower Then
                       cGroup = curGroup
                   End If
               Next
           End If

           Return cGroup
       End Function
   End Class

' Bridges the owning IMApp to four public IM network connections, the AOL, MSN, YHO and JAB
' fields, each a PublicNetworkConnection from MultiNetATLLib. CreateManager resets a network's
' state, signs on and starts a shared one-second timer whose ticks poll every live connection with
' CheckForEvents under objSync. The per-network handlers below turn connection events into changes
' to MyApp's contacts and groups and into MyApp's Raise calls. Outgoing status, contact and group
' changes go to the connection and are mirrored in MyApp's local model. TerminateManager and
' CleanUp tear connections down under the same lock.
#Region " Imports "
Imports Microsoft.VisualBasic
Imports System
Imports System.Timers
Imports System.Text.RegularExpressions
Imports MultiNetATLLib
Imports System.Drawing.Imaging
#End Region

''' <summary>
''' One instance serves one IMApp, which is set through Parent. Parent must be set before anything
''' else runs, because CreateManager and nearly every handler dereference MyApp; CreateManager's
''' first step writes MyApp.cRef to the trace. Per-network state lives in parallel fields, one set
''' for each network: online flag, status, group map, pending-add list and lost flag. The four sets
''' meet only through the shared timer, objSync and MyApp.
''' </summary>
Friend Class IMIntegrationManager
#Region " Public Events "

    'Recibidos desde full-integration.dll
    Public Event Connected(ByRef NetworkType As IMNetworkType)
    ''' <summary>
    ''' Raised by a LostConnection handler when the network had already come online. Library reason
    ''' 0 becomes DuplicatedLogin; every other reason becomes NetworkError.
    ''' </summary>
    Public Event Disconnected(ByRef NetworkType As IMNetworkType, ByVal reason As IMErrorCode)
    ''' <summary>
    ''' Raised by a LostConnection handler when the loss comes before the network was online.
    ''' Reasons 1, 2 and 3 map to NetworkError, ServerRefused and ConnectingTooFast, and anything
    ''' else maps to NetworkError. An MSN or JAB username that fails the format check in
    ''' CreateManager is reported through MyApp.RaisePublicNetworkConnectionFailed instead of this
    ''' event.
    ''' </summary>
    Public Event ConnectionFailed(ByRef NetworkType As IMNetworkType, ByRef Reason As IMErrorCode, ByRef Description As String)

#End Region

#Region " Declarations "
    ''' <summary>
    ''' Declared WithEvents, so assigning a new object moves every Handles handler below onto it,
    ''' and setting the field to Nothing detaches them. Nothing means the network has no connection,
    ''' both before CreateManager and after TerminateManager. The timer, SetStatus, TerminateManager
    ''' and CleanUp each test for Nothing before using a connection.
    ''' </summary>
    Public WithEvents AOL As PublicNetworkConnection
    Public WithEvents YHO As PublicNetworkConnection
    Public WithEvents JAB As PublicNetworkConnection
    Public WithEvents MSN As PublicNetworkConnection
    Public bAOLAuth As Boolean
    Public bMSNAuth As Boolean
    Public bYHOAuth As Boolean
    Public bJABAuth As Boolean
    ''' <summary>
    ''' Online flags are set True by the first ContactReceived or Online event and cleared only by
    ''' TerminateManager. They gate the RenameFolder methods, make GetStatus report the stored
    ''' status, and decide between ConnectionFailed and Disconnected when a connection is lost. A
    ''' lost connection does not clear them.
    ''' </summary>
    Public bAOLOnline As Boolean
    Public bMSNOnline As Boolean
    Public bYHOOnline As Boolean
    Public bJABOnline As Boolean
    Public bMSPOnline As Boolean
    ''' <summary>
    ''' Read only by CleanNetwork, where True forces the isConnected check even when MyApp reports
    ''' Unconnected.
    ''' </summary>
    Public bTerminating As Boolean
    ''' <summary>
    ''' Created with the instance and left disabled by the constructor. CreateManager enables it,
    ''' the Elapsed handler switches it off and on around each tick, and CleanUp disposes it and
    ''' sets it to Nothing. Each re-enable in Elapsed checks for Nothing first, because CleanUp
    ''' clears this field.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' The owning application. It holds the contact and group collections, the connected user's
    ''' settings and every Raise method used here.
    ''' </summary>
    Public MyApp As NorviTro.IMApp
    ''' <summary>
    ''' Per-network maps from a group name to the IMGroup that MyApp holds under that name, so one
    ''' IMGroup object can sit in several maps at once. CreateManager replaces each map with an
    ''' empty one; for MSN this happens only after a successful format check. Terminating YHO sets
    ''' YHOGroups to Nothing, so the RenameFolder methods check the online flag before they touch a
    ''' map.
    ''' </summary>
    Public AOLGroups As Generic.Dictionary(Of String, IMGroup)
    Public MSNGroups As Generic.Dictionary(Of String, IMGroup)
    Public YHOGroups As Generic.Dictionary(Of String, IMGroup)
    Public JABGroups As Generic.Dictionary(Of String, IMGroup)
    ''' <summary>
    ''' Set by the LostConnection handlers and reset by CreateManager. While one is set, the timer
    ''' stops calling CheckForEvents on that AOL, YHO or JAB connection. The MSN connection is
    ''' polled without consulting this flag.
    ''' </summary>
    Private bLostMSN As Boolean
    Private bLostYHO As Boolean
    Private bLostAOL As Boolean
    Private bLostJAB As Boolean
    Private bRaisedMsnOnline As Boolean
    ''' <summary>
    ''' The username last passed to CreateManager for each network. It is stored before any
    ''' validation, so an MSN or JAB name that fails the format check is still kept here.
    ''' </summary>
    Public m_szAOLUserName As String
    Public m_szMSNUserName As String
    Public m_szYHOUserName As String
    Public m_szJABUserName As String
    ''' <summary>
    ''' The status last requested through SetStatus for each network. CreateManager and the
    ''' LostConnection handlers reset it to Offline, and GetStatus returns it only while the
    ''' matching online flag is set. For JAB, Invisible is stored as Busy.
    ''' </summary>
    Public AOLStatus As IMUserStatus
    Public MSNStatus As IMUserStatus
    Public YHOStatus As IMUserStatus
    Public JABStatus As IMUserStatus
    Public LastMSNAdd As String
    Public sWebSolver As String
    ''' <summary>
    ''' The friendly name of the signed-in MSN account, overwritten by every GotFriendlyName event.
    ''' </summary>
    Public savedMFN As String
    Private bJabDiscn As Boolean
    Private avoidMSN As Boolean
    Private MSPhashtable As Hashtable
    Public MSPMessageHash As Hashtable
    'Para el control del answer (Si soy rojo para todos o si sali de la lista blanca y me agregaron)
    Private MSNAddedContacts As Generic.List(Of String)
    Private YHOAddedContacts As Generic.List(Of String)
    Private JABAddedContacts As Generic.List(Of String)
    Private AOLAddedContacts As Generic.List(Of String)
    ''' <summary>
    ''' The lock shared by the timer tick and TerminateManager. SyncLock is re-entrant on one
    ''' thread, so TerminateManager's All case can call itself, and SetStatus can reach
    ''' TerminateManager, without deadlock. It is created in the constructor; a SyncLock on Nothing
    ''' throws.
    ''' </summary>
    Private objSync As Object
    Private ttimer As Threading.Timer

#End Region

#Region " Group Management "

    ''' <summary>
    ''' Renames a group on every network that has it, in the order MSN, AOL, JAB, YHO. Each
    ''' per-network call acts only when that network is online, the old name is mapped and the new
    ''' name is not; otherwise that network is skipped silently. A rename can therefore take effect
    ''' on some networks and do nothing on others.
    ''' </summary>
    Friend Sub RenameFolder(ByVal OldName As String, ByVal NewName As String)
        RenameFolderMSN(OldName, NewName)
        RenameFolderAOL(OldName, NewName)
        RenameFolderJAB(OldName, NewName)
        RenameFolderYHO(OldName, NewName)
    End Sub

    ''' <summary>
    ''' Worked example: renaming Work to Office while YHO is online, with Work in YHOGroups and
    ''' Office absent. The rename goes to the server, the Work entry is dropped, and Office is
    ''' mapped to MyApp's existing Office group or to a new one. The IMGroup that was under Work
    ''' stays in MyApp; only this map forgets it. The online check also keeps the method away from
    ''' YHOGroups after TerminateManager has set it to Nothing.
    ''' </summary>
    Private Sub RenameFolderYHO(ByVal OldName As String, ByVal NewName As String)

        If Me.bYHOOnline Then

            If YHOGroups.ContainsKey(OldName) And Not YHOGroups.ContainsKey(NewName) Then

                ' The server is told first. If RenameGroup throws, the exception leaves the method
                ' before the local map changes.
                Me.YHO.RenameGroup(OldName, NewName)

                YHOGroups.Remove(OldName)

                ' Looked up in MyApp instead of reusing the old IMGroup. If another network
                ' already has a group with the new name, both maps end up pointing at that one
                ' object.
                Dim OpenGroup As IMGroup = Me.MyApp.GetGroup(NewName)

                If OpenGroup Is Nothing Then
                    OpenGroup = Me.MyApp.AddGroup(NewName)
                End If

                YHOGroups.Add(NewName, OpenGroup)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Same steps as RenameFolderYHO, applied to the JAB connection and JABGroups.
    ''' </summary>
    Private Sub RenameFolderJAB(ByVal OldName As String, ByVal NewName As String)

        If Me.bJABOnline Then

            If JABGroups.ContainsKey(OldName) And Not JABGroups.ContainsKey(NewName) Then

                Me.JAB.RenameGroup(OldName, NewName)

                JABGroups.Remove(OldName)

                Dim OpenGroup As IMGroup = Me.MyApp.GetGroup(NewName)

                If OpenGroup Is Nothing Then
                    OpenGroup = Me.MyApp.AddGroup(NewName)
                End If

                JABGroups.Add(NewName, OpenGroup)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Same steps as RenameFolderYHO, applied to the MSN connection and MSNGroups.
    ''' </summary>
    Private Sub RenameFolderMSN(ByVal OldName As String, ByVal NewName As String)

        If Me.bMSNOnline Then

            If MSNGroups.ContainsKey(OldName) And Not MSNGroups.ContainsKey(NewName) Then

                Me.MSN.RenameGroup(OldName, NewName)

                MSNGroups.Remove(OldName)

                Dim OpenGroup As IMGroup = Me.MyApp.GetGroup(NewName)

                If OpenGroup Is Nothing Then
                    OpenGroup = Me.MyApp.AddGroup(NewName)
                End If

                MSNGroups.Add(NewName, OpenGroup)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Same steps as RenameFolderYHO, applied to the AOL connection and AOLGroups.
    ''' </summary>
    Private Sub RenameFolderAOL(ByVal OldName As String, ByVal NewName As String)

        If Me.bAOLOnline Then

            If AOLGroups.ContainsKey(OldName) And Not AOLGroups.ContainsKey(NewName) Then

                Me.AOL.RenameGroup(OldName, NewName)

                AOLGroups.Remove(OldName)

                Dim OpenGroup As IMGroup = Me.MyApp.GetGroup(NewName)

                If OpenGroup Is Nothing Then
                    OpenGroup = Me.MyApp.AddGroup(NewName)
                End If

                AOLGroups.Add(NewName, OpenGroup)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Write-only link to the owning IMApp. It must be set before CreateManager or any handler
    ''' runs.
    ''' </summary>
    Friend WriteOnly Property Parent() As IMApp
        Set(ByVal Value As NorviTro.IMApp)
            Me.MyApp = Value
        End Set
    End Property

    Public Sub CreateGroup(ByRef szGroupName As String)

    End Sub
    ''' <summary>
    ''' Forwards straight to MyApp; no connection is told.
    ''' </summary>
    Friend Sub RemoveFolderInternal(ByRef FolderName As String)

        MyApp.RemoveFolderInternal(FolderName)

    End Sub

    ''' <summary>
    ''' Searches by each IMGroup's GroupName rather than by dictionary key. It returns the first
    ''' match, or Nothing when no group matches or the map is empty.
    ''' </summary>
    Private Function GetMsnGroupFromName(ByRef szGroupName As String) As IMGroup
        Dim found As IMGroup = Nothing
        For Each group As IMGroup In MSNGroups.Values
            If group.GroupName = szGroupName Then
                'We found it!
                found = group
                Exit For
            End If
        Next
        Return found
    End Function

#End Region

#Region " Contact Management "
    ''' <summary>
    ''' Asks the contact's own network to drop it from the named folder on the server; MyApp's local
    ''' membership is not changed here. SMS contacts, and networks not listed in the Select, lead to
    ''' no server call, though the trace line is still written.
    ''' </summary>
    Friend Sub RemoveContactFromGroup(ByRef imc As IMContact, ByRef szGroupName As String)
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} RemoveContactFromGroup {1} {2}", MyApp.cRef.ToString, imc.Username, szGroupName)

        Dim myOldGroup As IMGroup
        'Warning, the name of the group could change from options to our own
        'and in case of MSN remember that OnRegrouped event needs something defined
        'that also in that case the real old group is undefined because we simply
        'removed from many groups...
        Dim realGroup As String = szGroupName

        myOldGroup = MyApp.GetGroup(szGroupName)

        Select Case imc.NetworkType
            Case IMNetworkType.IMNetworkTypeSMS

            Case IMNetworkType.IMNetworkTypeAOLICQ
                Me.AOL.RemoveContactFromFolder(imc.Username, szGroupName)
            Case IMNetworkType.IMNetworkTypeMSN
                Me.MSN.RemoveContactFromFolder(imc.Username, szGroupName)
            Case IMNetworkType.IMNetworkTypeYHO
                Me.YHO.RemoveContactFromFolder(imc.Username, szGroupName)
        End Select

    End Sub

    ''' <summary>
    ''' Removes the contact from MyApp.MyContacts once its ParentGroups is empty; AllContacts keeps
    ''' it. A contact that is still in any group is left as it is.
    ''' </summary>
    Friend Sub RemoveIfNotInAnyGroup(ByRef imc As IMContact)
        Dim myGroups As IMGroups = imc.ParentGroups

        'If the contact has no groups... we remove the contact object, so, don't reflect it lately
        If myGroups.Count = 0 Then
            MyApp.MyContacts.Remove(imc.GetIMCI, imc.NetworkType)
        End If
    End Sub

    ''' <summary>
    ''' Adds a contact to a group on its network and then in MyApp. The steps run in this order:
    ''' return early if MyApp already has the user in that group, make sure MyApp has the group,
    ''' record the name as a pending add, send it to the server, then add the contact to AllContacts
    ''' and to the group locally. The pending entry must exist before the server call, so the
    ''' ContactReceived echo can be told apart from an ordinary contact-list entry.
    ''' </summary>
    Friend Sub AddContactToGroup(ByRef imc As IMContact, ByRef szGroupName As String)
        If MyApp.IsUserInGroup(imc.NetworkType, imc.id, szGroupName) Then
            Exit Sub
        End If

        Dim AddGroup As IMGroup = MyApp.GetGroup(szGroupName)

        'Si el grupo no existe, lo agrego
        If AddGroup Is Nothing Then
            AddGroup = MyApp.AddGroup(szGroupName)
        End If

        Dim szAddGroupName As String = szGroupName

        ' Only the name sent to the server changes here. An empty group becomes Contact List for
        ' AOL, YHO and JAB, while MSN gets the empty string. Locally the original name is used.
        ' For example, a YHO contact added with an empty group goes to the server under Contact
        ' List and to MyApp's empty-named group; YHO_ContactReceived maps Contact List back to the
        ' empty name, so both sides agree.
        If szAddGroupName = "" And imc.NetworkType <> IMNetworkType.IMNetworkTypeMSN Then
            szAddGroupName = "Contact List"
        End If

        Select Case imc.NetworkType
            Case IMNetworkType.IMNetworkTypeSMS

            Case IMNetworkType.IMNetworkTypeAOLICQ
                ' Lower-cased because the ContactReceived handlers compare the lower-cased
                ' received username against these lists, so Bob and bob count as one pending add.
                AOLAddedContacts.Add(imc.Username.ToLower)
                Me.AOL.AddContact(imc.Username, szAddGroupName)
            Case IMNetworkType.IMNetworkTypeMSN
                MSNAddedContacts.Add(imc.Username.ToLower)
                Me.MSN.AddContact(imc.Username, szAddGroupName)
            Case IMNetworkType.IMNetworkTypeYHO
                YHOAddedContacts.Add(imc.Username.ToLower)
                Me.YHO.AddContact(imc.Username, szAddGroupName)
            Case IMNetworkType.IMNetworkTypeJabber
                JABAddedContacts.Add(imc.Username.ToLower)
                Me.JAB.AddContact(imc.Username, szAddGroupName)
        End Select

        ' AllContacts and the local group are updated for every network, SMS included, even though
        ' SMS sent nothing above.
        MyApp.AllContacts.Add(imc.GetIMCI, imc.NetworkType)

        MyApp.AddContactToGroupLocal(imc, szGroupName)

        AddGroup = Nothing

    End Sub

    Friend Sub MoveContactToGroup(ByRef imc As IMContact, ByRef szFromGroup As String, ByRef szToGroup As String)
        Dim FromGroup As IMGroup = MyApp.GetGroup(szFromGroup)
        Dim ToGroup As IMGroup = MyApp.GetGroup(szToGroup)
    End Sub

    Friend Function UserGroupsLocal(ByRef contact As IMContact) As IMGroups

        Return MyApp.UserGroupsLocal(contact)

    End Function
#End Region

#Region " Public Network Connection "

    ''' <summary>
    ''' Starts or restarts one network. The result says whether a sign-on was issued, not whether it
    ''' succeeded; success shows up later as Connected and failure as ConnectionFailed. Each case
    ''' stores the username, clears the lost flag, replaces the pending-add list, tears down any
    ''' existing connection, resets the status to Offline, prepares a new group map, creates a
    ''' connection, signs on and applies the requested status. It returns False for an MSN or JAB
    ''' username that fails esFormatoValido and for any network without a case.
    ''' </summary>
    Public Function CreateManager(ByRef network As IMNetworkType, ByRef szUsername As String, ByRef szPassword As String, ByVal status As IMUserStatus) As Boolean

        ' The password argument is replaced by a fixed mask, so it never reaches the trace.
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} RemoveContactFromGroup {1} {2} {3}", MyApp.cRef.ToString, network.ToString, szUsername, "********")

        Dim result As Boolean = False
        Select Case network
            Case IMNetworkType.IMNetworkTypeAOLICQ
                m_szAOLUserName = szUsername
                bLostAOL = False

                AOLAddedContacts = New Generic.List(Of String)

                ' An existing connection is disconnected first. Simply overwriting the WithEvents
                ' field would detach its handlers without ever calling Disconnect on it.
                If Not Me.AOL Is Nothing Then
                    TerminateManager(network)
                End If

                AOLStatus = IMUserStatus.IMUserStatusOffline
                AOLGroups = New Generic.Dictionary(Of String, IMGroup)

                AOL = New PublicNetworkConnectionClass

                ' Passed as SignOn's fourth argument: 1 when the connected user's AOL
                ' authorization value is set, otherwise 0. The other networks always pass 0.
                Dim allowBuddiesOnly As Integer = 0

                If Me.MyApp.iConnectedUser.GetAuthorizationValue(IMNetworkType.IMNetworkTypeAOLICQ) Then
                    allowBuddiesOnly = 1
                End If

                AOL.SignOn("aim", szUsername, szPassword, allowBuddiesOnly)
                ' Runs right after SignOn, before any Online event. A requested status of Offline
                ' therefore reaches SetStatus's Offline branch and terminates the connection just
                ' created, yet CreateManager still returns True. Any other status is stored and
                ' sent to the library at once.
                SetStatus(IMNetworkType.IMNetworkTypeAOLICQ, status)
                result = True
            Case IMNetworkType.IMNetworkTypeMSN
                m_szMSNUserName = szUsername
                bLostMSN = False
                MSNAddedContacts = New Generic.List(Of String)

                If Not Me.MSN Is Nothing Then
                    TerminateManager(network)
                End If

                MSNStatus = IMUserStatus.IMUserStatusOffline
                MSN = New PublicNetworkConnectionClass
                ' If the format check fails, nothing signs on and result stays False. The new
                ' connection object stays assigned, though, so the timer still polls it and
                ' TerminateManager can still tear it down.
                If esFormatoValido(szUsername) Then
                    MSN.SignOn("msn", szUsername, szPassword, 0)
                    SetStatus(IMNetworkType.IMNetworkTypeMSN, status)
                    ' MSN's group map is created only after a sign-on has been issued. The other
                    ' networks create theirs before signing on.
                    MSNGroups = New Generic.Dictionary(Of String, IMGroup)
                    result = True
                Else
                    MyApp.RaisePublicNetworkConnectionFailed(IMNetworkType.IMNetworkTypeMSN, IMErrorCode.IMErrorCode_NotValidUsername, "Invalid username")
                End If
            Case IMNetworkType.IMNetworkTypeJabber
                m_szJABUserName = szUsername
                bLostJAB = False


                JABAddedContacts = New Generic.List(Of String)

                If Not Me.JAB Is Nothing Then
                    TerminateManager(network)
                End If

                JABStatus = IMUserStatus.IMUserStatusOffline
                JABGroups = New Generic.Dictionary(Of String, IMGroup)
                JAB = New PublicNetworkConnectionClass
                ' Same format check as MSN. JABGroups was already replaced above, so it is empty
                ' even when the username is rejected.
                If esFormatoValido(szUsername) Then
                    JAB.SignOn("gtalk", szUsername, szPassword, 0)
                    SetStatus(IMNetworkType.IMNetworkTypeJabber, status)
                    result = True
                Else
                    MyApp.RaisePublicNetworkConnectionFailed(IMNetworkType.IMNetworkTypeJabber, IMErrorCode.IMErrorCode_NotValidUsername, "Invalid username")
                End If
            Case IMNetworkType.IMNetworkTypeYHO
                m_szYHOUserName = szUsername
                bLostYHO = False
                YHOAddedContacts = New Generic.List(Of String)

                ' This must come before YHOGroups is replaced. TerminateManager for YHO sets
                ' YHOGroups to Nothing, which would wipe a map created earlier.
                If Not Me.YHO Is Nothing Then
                    TerminateManager(network)
                End If

                YHOStatus = IMUserStatus.IMUserStatusOffline
                YHOGroups = New Generic.Dictionary(Of String, IMGroup)

                YHO = New PublicNetworkConnectionClass
                YHO.SignOn("yahoo", szUsername, szPassword, 0)
                SetStatus(IMNetworkType.IMNetworkTypeYHO, status)

                result = True

            ' SMS, All and any other value do nothing here, but they still fall through to
            ' starting the timer.
            Case Else
                result = False
        End Select
        ' One timer serves every network. It is started at one tick per 1000 ms only if it is not
        ' already running; CleanUp disposed of it, so after that a new one is made.
        If myTimer Is Nothing Then myTimer = New Timers.Timer
        If Not myTimer.Enabled Then
            myTimer.Interval = 1000
            myTimer.Enabled = True
        End If

        Return result

    End Function

    ''' <summary>
    ''' Takes one network, or all of them, offline under objSync, so a timer tick cannot poll a
    ''' connection while it is being disconnected. Each case first clears that network's contacts
    ''' through CleanNetwork while the connection field is still set. It then clears the online
    ''' flag, disconnects and sets the field to Nothing, which detaches its handlers. JAB also
    ''' resets JABStatus and sets bJabDiscn; YHO also resets YHOStatus and drops YHOGroups. With no
    ''' connection present, only CleanNetwork and the flag changes run.
    ''' </summary>
    Public Sub TerminateManager(ByRef network As IMNetworkType)
        SyncLock objSync
            Select Case network
                Case IMNetworkType.IMNetworkTypeJabber
                    CleanNetwork(IMNetworkType.IMNetworkTypeJabber)
                    bJabDiscn = True
                    JABStatus = IMUserStatus.IMUserStatusOffline
                    bJABOnline = False
                    If Not Me.JAB Is Nothing Then
                        JAB.Disconnect()
                        JAB = Nothing
                    End If

                Case IMNetworkType.IMNetworkTypeAOLICQ
                    CleanNetwork(IMNetworkType.IMNetworkTypeAOLICQ)
                    bAOLOnline = False
                    If Not Me.AOL Is Nothing Then
                        Me.AOL.Disconnect()
                        Me.AOL = Nothing
                    End If

                Case IMNetworkType.IMNetworkTypeMSN
                    CleanNetwork(IMNetworkType.IMNetworkTypeMSN)
                    bMSNOnline = False

                    If Not Me.MSN Is Nothing Then
                        Me.MSN.Disconnect()
                        Me.MSN = Nothing
                    End If

                Case IMNetworkType.IMNetworkTypeYHO
                    CleanNetwork(IMNetworkType.IMNetworkTypeYHO)
                    bYHOOnline = False

                    If Not Me.YHO Is Nothing Then
                        Me.YHO.Disconnect()
                        Me.YHO = Nothing
                    End If

                    YHOStatus = IMUserStatus.IMUserStatusOffline
                    YHOGroups = Nothing

                ' Each nested call takes objSync again on the same thread and runs the
                ' InitCollections check at its end. With MyApp Unconnected, InitCollections can
                ' therefore run from the nested call that frees the last connection and again from
                ' this outer call.
                Case IMNetworkType.IMNetworkTypeAll

                    TerminateManager(IMNetworkType.IMNetworkTypeAOLICQ)
                    TerminateManager(IMNetworkType.IMNetworkTypeMSN)
                    TerminateManager(IMNetworkType.IMNetworkTypeYHO)
                    TerminateManager(IMNetworkType.IMNetworkTypeJabber)

            End Select

            ' MyApp's collections are reset only when MyApp reports Unconnected and no connection
            ' object is left. Terminating one network while others remain leaves the collections
            ' alone.
            If MyApp.Unconnected And Me.AOL Is Nothing And Me.YHO Is Nothing And Me.JAB Is Nothing And Me.MSN Is Nothing Then
                MyApp.InitCollections() '<<InitCollections in First DisConnection
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Final teardown. The timers are disposed first so no new tick starts. TerminateManager then
    ''' runs for each existing connection, and each call takes objSync, so it waits for a tick
    ''' already inside the lock to leave. If MyApp was never set, the connections are left alone. A
    ''' later CreateManager builds a new timer.
    ''' </summary>
    Public Sub CleanUp()

        If Not IsNothing(myTimer) Then
            myTimer.Dispose()
            myTimer = Nothing
        End If
        If Not IsNothing(ttimer) Then
            ttimer.Dispose()
            ttimer = Nothing
        End If
        If Not MyApp Is Nothing Then
            If Not Me.AOL Is Nothing Then
                TerminateManager(IMNetworkType.IMNetworkTypeAOLICQ)
            End If
            If Not Me.YHO Is Nothing Then
                TerminateManager(IMNetworkType.IMNetworkTypeYHO)
            End If
            If Not Me.JAB Is Nothing Then
                TerminateManager(IMNetworkType.IMNetworkTypeJabber)
            End If
            If Not Me.MSN Is Nothing Then
                TerminateManager(IMNetworkType.IMNetworkTypeMSN)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Forwards a typing notice for a contact straight to MyApp.
    ''' </summary>
    Public Sub ReceivedTyping(ByVal imc As _IMContactInterface, ByVal isIt As Boolean)
        MyApp.ReceivedTyping(imc, isIt)
    End Sub

    ''' <summary>
    ''' The field initializer has already created myTimer, and it stays disabled until CreateManager
    ''' runs. Group maps and pending-add lists are not created here but in CreateManager, so contact
    ''' and group calls for a network need CreateManager for that network first.
    ''' </summary>
    Public Sub New()

        myTimer.Enabled = False
        objSync = New Object

    End Sub

    ''' <summary>
    ''' Removes every contact of one network from MyApp, first from each of its local groups and
    ''' then from AllContacts. The contacts are gathered into a separate list first, because
    ''' removing from AllContacts while enumerating it would break the enumeration. It does nothing
    ''' when MyApp is not connected or AllContacts is Nothing.
    ''' </summary>
    Friend Sub CleanContacts(ByRef netType As IMNetworkType)

        Dim toRemove As New Generic.List(Of IMContact)

        If Not MyApp.isConnected Then
            Exit Sub
        End If

        If MyApp.AllContacts Is Nothing Then Exit Sub

        For Each contact As IMContact In MyApp.AllContacts
            If contact.NetworkType = netType Then
                toRemove.Add(contact)
            End If
        Next

        For Each conToRem As IMContact In toRemove

            Dim myGroups As IMGroups = conToRem.ParentGroups

            For Each group As IMGroup In myGroups
                MyApp.RemoveContactFromGroupLocal(conToRem, group.GroupName)
            Next group

            MyApp.AllContacts.Remove(conToRem)
        Next conToRem


    End Sub
    ''' <summary>
    ''' Returns Offline unless the network's online flag is set; in that case it returns the stored
    ''' status, which a LostConnection handler has already set to Offline after a loss. SMS always
    ''' reports Online, and All or any other value reports Offline.
    ''' </summary>
    Public Function GetStatus(ByRef network As IMNetworkType) As IMUserStatus

        Dim resultStatus As IMUserStatus = IMUserStatus.IMUserStatusOffline

        If network = IMNetworkType.IMNetworkTypeMSN Then
            If bMSNOnline Then
                resultStatus = MSNStatus
            End If
        ElseIf network = IMNetworkType.IMNetworkTypeYHO Then
            If bYHOOnline Then
                resultStatus = YHOStatus
            End If
        ElseIf network = IMNetworkType.IMNetworkTypeAOLICQ Then
            If bAOLOnline Then
                resultStatus = AOLStatus
            End If
        ElseIf network = IMNetworkType.IMNetworkTypeJabber Then
            If bJABOnline Then
                resultStatus = JABStatus
            End If
        ElseIf network = IMNetworkType.IMNetworkTypeSMS Then
            'SMS is allways online if the user is strongauthenticated
            'to the service and do not have it blocked.
            resultStatus = IMUserStatus.IMUserStatusOnline
        End If
        Return resultStatus
    End Function

    ''' <summary>
    ''' Applies a status to one network, or with All to each of the four in the order JAB, YHO, MSN,
    ''' AOL. A network without a connection is skipped. Offline sends no status and calls
    ''' TerminateManager instead. Any other value is stored in the status field and sent as the
    ''' library's integer code through SDKStatus2LibPurp.
    ''' </summary>
    Public Sub SetStatus(ByRef network As IMNetworkType, ByRef NewStatus As IMUserStatus)

        If network = IMNetworkType.IMNetworkTypeJabber Or _
            network = IMNetworkType.IMNetworkTypeAll Then
            If Not Me.JAB Is Nothing Then
                If NewStatus = IMUserStatus.IMUserStatusOffline Then
                    Me.TerminateManager(IMNetworkType.IMNetworkTypeJabber)
                Else
                    ' JAB gets no Invisible here; it becomes Busy before being stored and sent.
                    ' Because NewStatus is ByRef, the rewrite sticks. SetStatus(All, Invisible)
                    ' with JAB connected sends Busy (9) to every network and changes the caller's
                    ' variable, while with no JAB connection the others get Invisible (13).
                    ' CreateManager passes its own ByVal parameter, so only its copy changes.
                    If NewStatus = IMUserStatus.IMUserStatusInvisible Then
                        NewStatus = IMUserStatus.IMUserStatusBusy
                    End If
                    Me.JABStatus = NewStatus
                    ' NewStatus is an IMUserStatus, so this call resolves to the IMUserStatus
                    ' overload of SDKStatus2LibPurp.
                    Me.JAB.SetStatus(SDKStatus2LibPurp(NewStatus), "")
                End If
            End If
        End If

        If network = IMNetworkType.IMNetworkTypeYHO Or _
            network = IMNetworkType.IMNetworkTypeAll Then
            If Not Me.YHO Is Nothing Then
                If NewStatus = IMUserStatus.IMUserStatusOffline Then
                    Me.TerminateManager(IMNetworkType.IMNetworkTypeYHO)
                Else
                    Me.YHOStatus = NewStatus
                    Me.YHO.SetStatus(SDKStatus2LibPurp(NewStatus), "")
                End If
            End If
        End If

        If network = IMNetworkType.IMNetworkTypeMSN Or _
           network = IMNetworkType.IMNetworkTypeAll Then
            If Not Me.MSN Is Nothing Then
                If NewStatus = IMUserStatus.IMUserStatusOffline Then
                    Me.TerminateManager(IMNetworkType.IMNetworkTypeMSN)
                Else
                    MSNStatus = NewStatus
                    MSN.SetStatus(SDKStatus2LibPurp(NewStatus), "")
                End If
            End If
        End If

        If network = IMNetworkType.IMNetworkTypeAOLICQ Or _
           network = IMNetworkType.IMNetworkTypeAll Then
            If Not Me.AOL Is Nothing Then
                If NewStatus = IMUserStatus.IMUserStatusOffline Then
                    Me.TerminateManager(IMNetworkType.IMNetworkTypeAOLICQ)
                Else
                    AOLStatus = NewStatus
                    AOL.SetStatus(SDKStatus2LibPurp(NewStatus), "")
                End If
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Cleans up every contact of one network by calling each contact's CleanUp. The guard works
    ''' like this. With MyApp reporting Unconnected and bTerminating False, the method carries on
    ''' whether or not MyApp isConnected. If MyApp is not Unconnected, or bTerminating is set, it
    ''' carries on only when isConnected is True. It also returns early when MyApp or AllContacts is
    ''' Nothing.
    ''' </summary>
    Friend Sub CleanNetwork(ByRef network As IMNetworkType)

        If MyApp Is Nothing Then Exit Sub

        If Not MyApp.Unconnected() Or bTerminating Then
            If Not MyApp.isConnected Then
                Exit Sub
            End If
        End If


        If MyApp.AllContacts Is Nothing Then Exit Sub

        Dim groups As Generic.Dictionary(Of String, IMGroup)

        If network = IMNetworkType.IMNetworkTypeMSN Then
            groups = MSNGroups
        ElseIf network = IMNetworkType.IMNetworkTypeYHO Then
            groups = YHOGroups
        ElseIf network = IMNetworkType.IMNetworkTypeAOLICQ Then
            groups = AOLGroups
        ElseIf network = IMNetworkType.IMNetworkTypeJabber Then
            groups = JABGroups
        End If

        ' The values are copied into a list first, so the loop below never enumerates the live
        ' dictionary while each contact's CleanUp runs.
        Dim contacts As Generic.Dictionary(Of String, IMContact) = MyApp.AllContacts.iContacts
        Dim toClean As New Generic.List(Of IMContact)

        For Each contact As IMContact In contacts.Values
            toClean.Add(contact)
        Next

        For i As Integer = 0 To toClean.Count - 1

            If toClean.Item(i).NetworkType = network Then
                toClean(i).CleanUp()
            End If

        Next i

        ' When TerminateManager calls this, the terminating network's connection field is still
        ' set, and this test sees it. TerminateManager makes its own check after the field is
        ' Nothing.
        If MyApp.Unconnected() And Me.AOL Is Nothing And Me.YHO Is Nothing And Me.JAB Is Nothing Then
            MyApp.InitCollections()
        End If

    End Sub

#Region " Avoid Reference "

    'Legacy, offline profile exported
    Friend Sub SaveToLog(ByRef objType As Short, ByRef ObjID As Integer, ByRef Username As String, ByRef Title As String, ByRef Description As String, ByRef Sent As Byte)
        ' Forwards to MyApp's log. The handlers below pass False for Sent, which VB converts to a
        ' Byte of 0.
        MyApp.SaveToLog(objType, ObjID, Username, Title, Description, Sent)
    End Sub

    ''' <summary>
    ''' Forwards to MyApp to start a file transfer to the contact and returns MyApp's result.
    ''' </summary>
    Friend Function StartFT(ByRef theFile As String, ByRef imc As IMContact) As IMFileTransfer
        Return MyApp.StartFT(theFile, imc)
    End Function

    ''' <summary>
    ''' Looks up the IMContact for a contact interface through MyApp.
    ''' </summary>
    Friend Function GetIMC(ByRef imci As _IMContactInterface) As IMContact
        Return MyApp.GetIMC(imci)
    End Function


    'Extrano estaba yo antes jajaj..., habia que comprobar algunas variables... bueno, con esto tenes
    'en cada network que pasa con los permisos.
    Friend Sub SetJABAuth()

        If MyApp.ConnectedUserProfile.GetAuth(IMNetworkType.IMNetworkTypeJabber) Then
        End If

    End Sub

#End Region
    ''' <summary>
    ''' The timer is switched off on entry and switched back on as the tick ends. This means a slow
    ''' CheckForEvents never overlaps the next tick, which a System.Timers.Timer would otherwise
    ''' fire on another pool thread. TerminateManager takes the same lock, so a connection cannot be
    ''' disconnected and set to Nothing while it is being polled.
    ''' </summary>
    Private Sub myTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles myTimer.Elapsed
        Try
            myTimer.Enabled = False
            'sobrecargaba el ms???
            SyncLock objSync
                If Not Me.AOL Is Nothing Then
                    If Not bLostAOL Then
                        AOL.CheckForEvents()
                    End If
                End If
                ' The MSN connection is polled whenever it exists; no lost flag is consulted,
                ' unlike the other three.
                If Not MSN Is Nothing Then
                    MSN.CheckForEvents()
                End If
                If Not Me.YHO Is Nothing Then
                    If Not bLostYHO Then
                        YHO.CheckForEvents()
                    End If
                End If
                If Not Me.JAB Is Nothing Then
                    If Not bLostJAB Then
                        JAB.CheckForEvents()
                    End If
                End If
                ' When every connection field is Nothing the timer stays off. Polling then stops
                ' after the last TerminateManager until CreateManager switches it on again.
                If Not (Me.AOL Is Nothing) Or Not (Me.YHO Is Nothing) Or Not (Me.JAB Is Nothing) Or Not (Me.MSN Is Nothing) Then
                    If Not (Me.myTimer Is Nothing) Then
                        myTimer.Enabled = True
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' An exception ends the tick early. The timer is switched back on, so the next tick
            ' polls again; with no connection left, that tick leaves it off.
            Types.NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", MyApp.cRef.ToString, ex)
            If Not (Me.myTimer Is Nothing) Then myTimer.Enabled = True
        End Try
    End Sub

#Region " Aux Functions "
    Private Function esFormatoValido(ByVal szUsername As String) As Boolean

        Return Regex.Match(szUsername, "[-+\w]+([-+.'][-+\w]+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*").Success

    End Function
#End Region

#Region " MSN Callbacks "
    ''' <summary>
    ''' Handles an incoming MSN authorization request. The requester is found in AllContacts, or
    ''' created there as an offline MSN contact carrying the friendly name. Unless the MSN policy is
    ''' AddAndChatRestricted, the request goes to the app through RaiseAuthReceived when the
    ''' connected user's MSN authorization value is set, and is otherwise accepted at once. Under
    ''' AddAndChatRestricted nothing is raised or accepted, though a new contact has still been
    ''' added to AllContacts.
    ''' </summary>
    Private Sub MSN_AuthorizationRequestReceived(ByVal sWho As String, ByVal sFriendlyName As String) Handles MSN.AuthorizationRequestReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_AuthorizationRequestReceived swho {1} sFriendlyName {2}", MyApp.cRef.ToString, sWho, sFriendlyName)

        ' An empty friendly name falls back to the address, so a contact created here never gets
        ' an empty display name.
        If sFriendlyName = "" Then sFriendlyName = sWho

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeMSN) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)
        Else

            Dim newContact As New IMMSNContact
            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.SetParent(Me)
            newContact.mDisplayName = sFriendlyName
            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeMSN)
            ' Re-read through AllContacts.GetContact, which returns the IMContact type the code
            ' below works with.
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)

        End If

        If MyApp.MSNnetwPolicy <> PublicNetworkAccountPolicy.AddAndChatRestricted Then

            If MyApp.iConnectedUser.GetAuthorizationValue(IMNetworkType.IMNetworkTypeMSN) Then
                MyApp.RaiseAuthReceived(FoundIMC.GetIMCI)
            Else
                FoundIMC.AuthorizationRequestAccept()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs once for each MSN contact-list entry, in this order. The first entry marks MSN online
    ''' and raises Connected. The group is found or created in MyApp, with RaiseGroupReceived only
    ''' for a new group, and mapped in MSNGroups. The contact is reused from MyApp.cAllContacts or
    ''' created, reset to offline and parented here, then added to AllContacts and MyContacts. Its
    ''' display name is reset to the address before GetRenamed, and it joins the group locally.
    ''' Unlike AOL, YHO and JAB, an MSN group named Contact List is kept as is.
    ''' </summary>
    Private Sub MSN_ContactReceived(ByVal sWho As String, ByVal sGroupName As String) Handles MSN.ContactReceived

        'This when we log in or receive the contact list
        '********** It's called when the contact it's received from the server or 
        'to move to a new position.
        '---->    AddContactOk() IS CALLED AFTER THIS SUB !!!!

        'Al agregar un nuevo usuario a la lista de amigos se dispara esto, y luego
        'el de onlinechanged, el tema es que esto solo se dispara cuando conectamos...
        'luego, primero agrega los amigos que no sé porque lo hace.
        'Para evitar esto, usaremos la varible addingonline, al conectarnos setearemos
        'en true, usaremos localaddand para guardar el usuario que estoy agregando
        'para asi generar el evento Addok porque esto da COMO SI FUESE LO CONTRARIO
        'UN CIRCULO VICIOSO
        'Y EL MISMO SISTEMA, USANDO LAS MSNAddedContacts hay que usarlo con YHO y JABBER

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_AuthorizationRequestReceived swho {1} sGroupName {2}", MyApp.cRef.ToString, sWho, sGroupName)

        ' Any exception is traced and ends processing of this entry only; no Raise call that had
        ' not yet run for it happens.
        Try
            If Not Me.bMSNOnline Then
                bMSNOnline = True
                RaiseEvent Connected(IMNetworkType.IMNetworkTypeMSN)
            End If

            Dim OpenGroup As IMGroup = MyApp.GetGroup(sGroupName)

            If OpenGroup Is Nothing Then
                OpenGroup = MyApp.AddGroup(sGroupName)
                MyApp.RaiseGroupReceived(sGroupName)
            End If

            'por la duda, no se si va a venir el group de MSN, actualemte no viene asi que...
            If Not MSNGroups.ContainsKey(sGroupName) Then
                MSNGroups.Add(sGroupName, OpenGroup)
            End If

            Dim TempContact As IMMSNContact = MyApp.cAllContacts(sWho, IMNetworkType.IMNetworkTypeMSN)

            If TempContact Is Nothing Then
                TempContact = New IMMSNContact
                TempContact.SetUsername(sWho)
            End If

            TempContact.Status = IMContactStatus.IMContactStatusOffline
            TempContact.SetParent(Me)

            'Esta bien, pasa de imc a global contact list
            MyApp.AllContacts.Add(TempContact, IMNetworkType.IMNetworkTypeMSN)

            'Esta bien, para que siempre tenga nicknames, tengo en claro que mientras 
            'el que lo agrego no me aprueba no existe nada, pero, me sirve para tenerlo
            'siempre en back up por si lo wardo y luego me quiere volver a agregar...

            MyApp.MyContacts.Add(TempContact, IMNetworkType.IMNetworkTypeMSN)

            'Está bien poder administrarlo siempre y que tenga nickname.
            TempContact.mDisplayName = sWho

            MyApp.GetRenamed(TempContact)

            ' This reads as (GetGroup(...) Is Nothing) = False, because VB gives Is and = the same
            ' precedence and evaluates them left to right. The contact joins the group locally
            ' only when MyApp has that group.
            If MyApp.GetGroup(sGroupName) Is Nothing = False Then
                MyApp.AddContactToGroupLocal(TempContact.GetIMC, sGroupName)
            End If

            ' A lower-cased match with a name that AddContactToGroup sent means this entry is the
            ' server's echo of that add. The pending entry is removed and only AddOk is raised.
            If MSNAddedContacts.Contains(TempContact.Username.ToLower) Then
                'Sacar user de la lista de los en espera de add ok
                MSNAddedContacts.Remove(TempContact.Username.ToLower)
                MyApp.RaiseAddOk(TempContact.GetIMC)

            Else
                MyApp.RaiseContactReceivedToMyContacts(TempContact.GetIMC)
                MyApp.RaiseContactReceivedToGroup(TempContact.GetIMC, sGroupName)
            End If
        Catch ex As Exception
            Types.NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", MyApp.cRef.ToString, ex)
        End Try

    End Sub

    Private Sub MSN_GotFriendlyName(ByVal sFriendlyName As String) Handles MSN.GotFriendlyName
        savedMFN = sFriendlyName
    End Sub

    ''' <summary>
    ''' Multi-user chat messages are only traced; nothing reaches MyApp.
    ''' </summary>
    Private Sub MSN_IMChatReceived(ByVal sChatId As String, ByVal sWho As String, ByVal sMsg As String) Handles MSN.IMChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_IMChatReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

        'Chat (more than 2 users in a message) for MSN
    End Sub

    Private Sub MSN_IMChatTypingReceived(ByVal sChatId As String, ByVal sWho As String) Handles MSN.IMChatTypingReceived
        'No timers lets, I don´t wanna support notifications of typing for a multiuserchat
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_IMChatTypingReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    ''' <summary>
    ''' Raised when the user is in sWho's list. The contact is found in AllContacts or created there
    ''' as offline, with no display name and no policy check, then passed to
    ''' RaiseContactReceivedToHisContacts.
    ''' </summary>
    Private Sub MSN_IMInTheirList(ByVal sWho As String) Handles MSN.IMInTheirList
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_IMInTheirList sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact
        'FoundIMC maintains always a reference to the contact...
        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeMSN) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)
        Else
            Dim newContact As New IMMSNContact
            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.SetParent(Me)
            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeMSN)
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)
        End If

        MyApp.RaiseContactReceivedToHisContacts(FoundIMC)
    End Sub

    ''' <summary>
    ''' An unknown sender under the AddAndChatRestricted MSN policy is dropped, with no contact, no
    ''' log entry and no event. Otherwise the sender is found or created in AllContacts. The text
    ''' goes through Types.LimpiarHTMLReceived, is saved with SaveToLog, and is raised with the
    ''' local receive time from DateTime.Now. Known contacts are delivered under every policy.
    ''' </summary>
    Private Sub MSN_IMUserReceived(ByVal sWho As String, ByVal sMsg As String) Handles MSN.IMUserReceived

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeMSN) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)
        Else

            If MyApp.MSNnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted Then
                Exit Sub
            Else
                Dim newContact As New IMMSNContact

                newContact.SetUsername(sWho)
                newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
                newContact.SetParent(Me)
                MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeMSN)

                FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)
            End If

        End If
        sMsg = Types.LimpiarHTMLReceived(sMsg)
        Me.SaveToLog(151, _
                       FoundIMC.id, FoundIMC.Username, "Message Received", sMsg, _
                       False)

        MyApp.RaiseMessageReceived(FoundIMC, sMsg, False, DateTime.Now)

    End Sub

    ''' <summary>
    ''' Typing notices from unknown senders are ignored. For a known contact the app is told first,
    ''' then the contact's IsTypingReceived runs. The DirectCast expects the object behind GetIMCI
    ''' to be an IMMSNContact and throws otherwise.
    ''' </summary>
    Private Sub MSN_IMUserTypingReceived(ByVal sWho As String) Handles MSN.IMUserTypingReceived

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_IMUserTypingReceived sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact = Nothing

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeMSN) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)
        End If

        If Not FoundIMC Is Nothing Then
            MyApp.RaiseIsTypingReceived(FoundIMC, True)
            DirectCast(FoundIMC.GetIMCI, IMMSNContact).IsTypingReceived()
        End If

    End Sub
    ''' <summary>
    ''' Marks the connection lost and the status Offline, but leaves the online flag and the
    ''' connection object in place; TerminateManager is not called. The online flag decides the
    ''' event. For example, reason 2 before MSN came online is ServerRefused with the
    ''' incorrect-credentials text, while reason 2 after it came online is a NetworkError
    ''' disconnect.
    ''' </summary>
    Private Sub MSN_LostConnection(ByVal iReason As Integer) Handles MSN.LostConnection
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_LostConnection iReason {1}", MyApp.cRef.ToString, iReason.ToString)

        bLostMSN = True
        MSNStatus = IMUserStatus.IMUserStatusOffline

        If Not bMSNOnline Then
            Select Case iReason
                Case 1
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeMSN, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
                Case 3
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeMSN, IMErrorCode.IMErrorCode_ConnectingTooFast, "You are trying to connect too frequently")
                Case 2
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeMSN, IMErrorCode.IMErrorCode_ServerRefused, "Username or password incorrect.")
                Case Else
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeMSN, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
            End Select
        Else
            Select Case iReason
                Case 0
                    'Log on failed because someone else logged on with this ID
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeMSN, IMErrorCode.IMErrorCode_DuplicatedLogin)
                Case Else
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeMSN, IMErrorCode.IMErrorCode_NetworkError)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Raises Connected only if no contact-list entry has already done so.
    ''' RaisePublicNetworkContactListCompleted is raised on every Online event.
    ''' </summary>
    Private Sub MSN_Online() Handles MSN.Online

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_Online", MyApp.cRef.ToString)

        If Not Me.bMSNOnline Then
            bMSNOnline = True
            RaiseEvent Connected(IMNetworkType.IMNetworkTypeMSN)
        End If

        MyApp.RaisePublicNetworkContactListCompleted(IMNetworkType.IMNetworkTypeMSN)

    End Sub

    ''' <summary>
    ''' Applies a contact's new status and friendly name to its entries in MyContacts and in
    ''' AllContacts. changed becomes True when either entry's mapped status or display name differs.
    ''' The new name is then written and GetRenamed runs whether or not anything changed.
    ''' RaiseStatusChanged fires once, with the AllContacts entry when there is one and otherwise
    ''' the MyContacts entry. A contact in neither collection is ignored. Library codes go through
    ''' libPurpContactStatus2SDK, so 5 becomes NotAvailable and a code with no case becomes Unknown.
    ''' </summary>
    Private Sub MSN_StatusChanged(ByVal sWho As String, ByVal iNewStatus As Integer, ByVal sMessage As String, ByVal sFriendlyName As String) Handles MSN.StatusChanged
        'Este tambien considerar los timers...
        'No timers lets, if you don´t receive that means that nothing changed

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_StatusChanged sWho {1} iNewStatus {2} sMessage {3} sFriendlyName {4}", MyApp.cRef.ToString, sWho, iNewStatus.ToString, sMessage, sFriendlyName)

        Dim changed As Boolean = False
        Dim FoundIMC As IMContact = Nothing

        If sFriendlyName = "" Then sFriendlyName = sWho

        If MyApp.MyContacts.Exists(sWho, IMNetworkType.IMNetworkTypeMSN) Then

            FoundIMC = MyApp.MyContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)

            ' Status and name are both compared before either is written. Only the status is set
            ' inside this If; the name is written after it regardless.
            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMMSNContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMMSNContact))

        End If

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeMSN) Then

            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeMSN)

            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMMSNContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMMSNContact))

        End If

        If changed Then
            MyApp.RaiseStatusChanged(FoundIMC)
        End If

    End Sub
    ''' <summary>
    ''' Chat joins and leaves are only traced.
    ''' </summary>
    Private Sub MSN_UserJoinedChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles MSN.UserJoinedChatReceived

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_UserJoinedChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub MSN_UserLeftChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles MSN.UserLeftChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} MSN_UserLeftChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub
#End Region

    ''' <summary>
    ''' Maps a contact status to the library code: Busy 9, NotAvailable 5, Online 1, Offline 0.
    ''' Every other value yields 100.
    ''' </summary>
    Private Function SDKStatus2LibPurp(ByVal Status As IMContactStatus) As Integer
        Select Case Status
            Case IMContactStatus.IMContactStatusBusy
                Return 9
            Case IMContactStatus.IMContactStatusNotAvailable
                Return 5
            Case IMContactStatus.IMContactStatusOnline
                Return 1
            Case IMContactStatus.IMContactStatusOffline
                Return 0

        End Select
        Return 100
    End Function
    ''' <summary>
    ''' The IMUserStatus overload that SetStatus uses: Busy 9, Invisible 13, NotAvailable 5, Offline
    ''' 0, Online 1. A value with no branch reaches End Function and returns the Integer default 0,
    ''' the same code as Offline.
    ''' </summary>
    Private Function SDKStatus2LibPurp(ByVal status As IMUserStatus) As Integer
        If status = IMUserStatus.IMUserStatusBusy Then
            Return 9
        ElseIf status = IMUserStatus.IMUserStatusInvisible Then
            Return 13
        ElseIf status = IMUserStatus.IMUserStatusNotAvailable Then
            Return 5
        ElseIf status = IMUserStatus.IMUserStatusOffline Then
            Return 0
        ElseIf status = IMUserStatus.IMUserStatusOnline Then
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Inverse of the IMUserStatus mapping above. A code with no case returns the default
    ''' IMUserStatus value.
    ''' </summary>
    Private Function libPurpUserStatus2SDK(ByVal intValue As Integer) As IMUserStatus
        Select Case intValue
            Case 9
                Return IMUserStatus.IMUserStatusBusy
            Case 13
                Return IMUserStatus.IMUserStatusInvisible
            Case 5
                Return IMUserStatus.IMUserStatusNotAvailable
            Case 0
                Return IMUserStatus.IMUserStatusOffline
            Case 1
                Return IMUserStatus.IMUserStatusOnline
        End Select
    End Function

    ''' <summary>
    ''' Converts a library code to a contact status. Only 0, 1, 5 and 9 are recognised; everything
    ''' else, 13 included, becomes Unknown. The StatusChanged handlers therefore see a change
    ''' whenever such a code replaces a known status.
    ''' </summary>
    Private Function libPurpContactStatus2SDK(ByVal intValue As Integer) As IMContactStatus
        Select Case intValue
            Case 0 : Return IMContactStatus.IMContactStatusOffline
            Case 1 : Return IMContactStatus.IMContactStatusOnline
            Case 5 : Return IMContactStatus.IMContactStatusNotAvailable
            Case 9 : Return IMContactStatus.IMContactStatusBusy
            Case Else : Return IMContactStatus.IMContactStatusUnknown
        End Select
    End Function

#Region " YHO Callbacks "
    ''' <summary>
    ''' Same flow as MSN_AuthorizationRequestReceived, using the YHO policy, the YHO authorization
    ''' value and IMYHOContact.
    ''' </summary>
    Private Sub YHO_AuthorizationRequestReceived(ByVal sWho As String, ByVal sFriendlyName As String) Handles YHO.AuthorizationRequestReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_AuthorizationRequestReceived swho {1} sFriendlyName {2}", MyApp.cRef.ToString, sWho, sFriendlyName)

        If sFriendlyName = "" Then sFriendlyName = sWho

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeYHO) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)
        Else

            Dim newContact As New IMYHOContact
            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.SetParent(Me)
            newContact.mDisplayName = sFriendlyName
            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeYHO)
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)

        End If

        If MyApp.YHOnetwPolicy <> PublicNetworkAccountPolicy.AddAndChatRestricted Then

            If MyApp.iConnectedUser.GetAuthorizationValue(IMNetworkType.IMNetworkTypeYHO) Then
                MyApp.RaiseAuthReceived(FoundIMC.GetIMCI)
            Else
                FoundIMC.AuthorizationRequestAccept()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same flow as MSN_ContactReceived, plus two YHO rules. A group named Contact List or Lista de
    ''' Contactos becomes the empty group name. When the group name equals the contact's own
    ''' address, ignoring case, no group is created or mapped and the contact is reported to the
    ''' empty group.
    ''' </summary>
    Private Sub YHO_ContactReceived(ByVal sWho As String, ByVal sGroupName As String) Handles YHO.ContactReceived
        'This when we log in or receive the contact list, it's called when the contact it's received from the server
        'to move to a new position

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_ContactReceived swho {1} sGroupName {2}", MyApp.cRef.ToString, sWho, sGroupName)

        Try

            If Not Me.bYHOOnline Then
                bYHOOnline = True
                RaiseEvent Connected(IMNetworkType.IMNetworkTypeYHO)
            End If

            'In YHO the group called "Contact List" is considered NO GROUP
            'so, we need to convert it into NO GROUP
            If sGroupName = "Contact List" Or sGroupName = "Lista de Contactos" Then
                sGroupName = ""
            End If

            ' This is (a = b) = False, so the block runs when the names differ. Example: contact
            ' ann in a group called Ann skips group creation and mapping. The contact still joins
            ' an existing Ann group locally below, if MyApp already has one.
            If sWho.ToLower = sGroupName.ToLower = False Then
                'Once we have socialtext in their own group, we don´t need the ToLower

                Dim OpenGroup As IMGroup = MyApp.GetGroup(sGroupName)

                If OpenGroup Is Nothing Then
                    OpenGroup = MyApp.AddGroup(sGroupName)
                    MyApp.RaiseGroupReceived(sGroupName)
                End If
                If Not YHOGroups.ContainsKey(sGroupName) Then
                    YHOGroups.Add(sGroupName, OpenGroup)
                End If
            End If

            Dim TempContact As IMYHOContact = MyApp.cAllContacts(sWho, IMNetworkType.IMNetworkTypeYHO)

            If TempContact Is Nothing Then
                TempContact = New IMYHOContact
                TempContact.SetUsername(sWho)
            End If

            TempContact.Status = IMContactStatus.IMContactStatusOffline
            TempContact.SetParent(Me)

            MyApp.AllContacts.Add(TempContact, IMNetworkType.IMNetworkTypeYHO)
            MyApp.MyContacts.Add(TempContact, IMNetworkType.IMNetworkTypeYHO)
            TempContact.mDisplayName = sWho

            MyApp.GetRenamed(TempContact)

            If MyApp.GetGroup(sGroupName) Is Nothing = False Then
                MyApp.AddContactToGroupLocal(TempContact.GetIMC, sGroupName)
            End If

            'YHO requires a DEV_ID to send Status. So, if one client of YHO authenticteda is modified
            'other connected clients should have a wey to know that we are online, to check that 
            'the client sends his DEV_ID during LogIn. This means that NewContactReceived()
            'could be called during LogIn and comes from that DEV_ID. 
            'To resolve that during our own log in we use YHOAddedContacts
            If YHOAddedContacts.Contains(TempContact.Username.ToLower) Then
                'Sacar user de la lista de los en espera de add ok
                YHOAddedContacts.Remove(TempContact.Username.ToLower)
                MyApp.RaiseAddOk(TempContact.GetIMC)

            Else
                MyApp.RaiseContactReceivedToMyContacts(TempContact.GetIMC)
                ' Repeats the same-name test, so a contact listed under a group named after itself
                ' is reported to the empty group.
                If sWho.ToLower = sGroupName.ToLower = False Then
                    MyApp.RaiseContactReceivedToGroup(TempContact.GetIMC, sGroupName)
                Else
                    MyApp.RaiseContactReceivedToGroup(TempContact.GetIMC, "")
                End If
            End If

        Catch ex As Exception
            Types.NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", MyApp.cRef.ToString, ex)
        End Try

    End Sub

    Private Sub YHO_IMChatReceived(ByVal sChatId As String, ByVal sWho As String, ByVal sMsg As String) Handles YHO.IMChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_IMChatReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub YHO_IMChatTypingReceived(ByVal sChatId As String, ByVal sWho As String) Handles YHO.IMChatTypingReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_IMChatTypingReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    ''' <summary>
    ''' Same as MSN_IMInTheirList, for YHO.
    ''' </summary>
    Private Sub YHO_IMInTheirList(ByVal sWho As String) Handles YHO.IMInTheirList
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_IMInTheirList sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeYHO) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)
        Else
            Dim newContact As New IMYHOContact
            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.SetParent(Me)
            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeYHO)

            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)
        End If

        MyApp.RaiseContactReceivedToHisContacts(FoundIMC)

    End Sub

    ''' <summary>
    ''' Same as MSN_IMUserReceived, with the YHO policy and IMYHOContact; the log entry uses type
    ''' 161.
    ''' </summary>
    Private Sub YHO_IMUserReceived(ByVal sWho As String, ByVal sMsg As String) Handles YHO.IMUserReceived
        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeYHO) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)
        Else

            If MyApp.YHOnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted Then
                Exit Sub
            Else
                Dim newContact As New IMYHOContact
                newContact.SetUsername(sWho)
                newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
                newContact.SetParent(Me)
                MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeYHO)

                FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)
            End If

        End If

        sMsg = Types.LimpiarHTMLReceived(sMsg)
        Me.SaveToLog(161, _
                        FoundIMC.id, FoundIMC.Username, "Message Received", sMsg, _
                        False)
        MyApp.RaiseMessageReceived(FoundIMC, sMsg, False, DateTime.Now)
    End Sub

    ''' <summary>
    ''' Same as MSN_IMUserTypingReceived; the cast here expects an IMYHOContact.
    ''' </summary>
    Private Sub YHO_IMUserTypingReceived(ByVal sWho As String) Handles YHO.IMUserTypingReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_IMUserTypingReceived sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact = Nothing

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeYHO) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)
        End If

        If Not FoundIMC Is Nothing Then
            MyApp.RaiseIsTypingReceived(FoundIMC, True)
            DirectCast(FoundIMC.GetIMCI, IMYHOContact).IsTypingReceived()
        End If
    End Sub

    ''' <summary>
    ''' Same reason mapping as MSN_LostConnection. Setting bLostYHO also stops the timer polling
    ''' this connection until CreateManager clears it.
    ''' </summary>
    Private Sub YHO_LostConnection(ByVal iReason As Integer) Handles YHO.LostConnection
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_LostConnection iReason {1}", MyApp.cRef.ToString, iReason.ToString)

        bLostYHO = True
        YHOStatus = IMUserStatus.IMUserStatusOffline

        If Not bYHOOnline Then
            Select Case iReason
                Case 1
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeYHO, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
                Case 3
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeYHO, IMErrorCode.IMErrorCode_ConnectingTooFast, "You are trying to connect too frequently")
                Case 2
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeYHO, IMErrorCode.IMErrorCode_ServerRefused, "Username or password incorrect.")
                Case Else
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeYHO, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
            End Select
        Else
            Select Case iReason
                Case 0
                    'Log on failed because someone else logged on with this ID
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeYHO, IMErrorCode.IMErrorCode_DuplicatedLogin)
                Case Else
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeYHO, IMErrorCode.IMErrorCode_NetworkError)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Same as MSN_Online, for YHO.
    ''' </summary>
    Private Sub YHO_Online() Handles YHO.Online
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_Online", MyApp.cRef.ToString)

        If Not Me.bYHOOnline Then
            bYHOOnline = True
            RaiseEvent Connected(IMNetworkType.IMNetworkTypeYHO)
        End If

        MyApp.RaisePublicNetworkContactListCompleted(IMNetworkType.IMNetworkTypeYHO)

    End Sub

    ''' <summary>
    ''' Same double update as MSN_StatusChanged. Unlike MSN, an empty friendly name is not replaced
    ''' by the address here, so it counts as a change against a non-empty display name.
    ''' </summary>
    Private Sub YHO_StatusChanged(ByVal sWho As String, ByVal iNewStatus As Integer, ByVal sMessage As String, ByVal sFriendlyName As String) Handles YHO.StatusChanged
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_StatusChanged sWho {1} iNewStatus {2} sMessage {3} sFriendlyName {4}", MyApp.cRef.ToString, sWho, iNewStatus.ToString, sMessage, sFriendlyName)

        Dim changed As Boolean = False
        Dim FoundIMC As IMContact = Nothing

        If MyApp.MyContacts.Exists(sWho, IMNetworkType.IMNetworkTypeYHO) Then

            FoundIMC = MyApp.MyContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)

            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMYHOContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMYHOContact))

        End If

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeYHO) Then

            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeYHO)

            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMYHOContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMYHOContact))

        End If

        If changed Then
            MyApp.RaiseStatusChanged(FoundIMC)
        End If

    End Sub

    Private Sub YHO_UserJoinedChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles YHO.UserJoinedChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_UserJoinedChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub YHO_UserLeftChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles YHO.UserLeftChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} YHO_UserLeftChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

#End Region

#Region " AIM Callbacks "
    ''' <summary>
    ''' Same flow as MSN_AuthorizationRequestReceived, for AOL. The difference is that an empty
    ''' friendly name is kept as the new contact's display name instead of being replaced by the
    ''' address.
    ''' </summary>
    Private Sub AOL_AuthorizationRequestReceived(ByVal sWho As String, ByVal sFriendlyName As String) Handles AOL.AuthorizationRequestReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_AuthorizationRequestReceived swho {1} sFriendlyName {2}", MyApp.cRef.ToString, sWho, sFriendlyName)

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeAOLICQ) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)
        Else

            Dim newContact As New IMAOLContact

            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.mDisplayName = sFriendlyName
            newContact.SetParent(Me)

            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeAOLICQ)
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)

        End If

        If MyApp.AOLnetwPolicy <> PublicNetworkAccountPolicy.AddAndChatRestricted Then

            If MyApp.iConnectedUser.GetAuthorizationValue(IMNetworkType.IMNetworkTypeAOLICQ) Then
                MyApp.RaiseAuthReceived(FoundIMC.GetIMCI)
            Else
                FoundIMC.AuthorizationRequestAccept()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same flow as MSN_ContactReceived, for AOL. The difference is that Contact List and Lista de
    ''' Contactos become the empty group name before the group is looked up.
    ''' </summary>
    Private Sub AOL_ContactReceived(ByVal sWho As String, ByVal sGroupName As String) Handles AOL.ContactReceived
        'This when we log in or receive the contact list, it's called when the contact it's received from the server
        'to move to a new position

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_ContactReceived swho {1} sGroupName {2}", MyApp.cRef.ToString, sWho, sGroupName)

        Try

            If Not Me.bAOLOnline Then
                bAOLOnline = True
                RaiseEvent Connected(IMNetworkType.IMNetworkTypeAOLICQ)
            End If

            'In AOL the group called "Contact List" is considered NO GROUP
            'so, we need to convert it into NO GROUP

            If sGroupName = "Contact List" Or sGroupName = "Lista de Contactos" Then
                sGroupName = ""
            End If

            Dim OpenGroup As IMGroup = MyApp.GetGroup(sGroupName)

            If OpenGroup Is Nothing Then
                OpenGroup = MyApp.AddGroup(sGroupName)
                MyApp.RaiseGroupReceived(sGroupName)
            End If
            If Not AOLGroups.ContainsKey(sGroupName) Then
                AOLGroups.Add(sGroupName, OpenGroup)
            End If

            Dim TempContact As IMAOLContact = MyApp.cAllContacts(sWho, IMNetworkType.IMNetworkTypeAOLICQ)

            If TempContact Is Nothing Then
                TempContact = New IMAOLContact
                TempContact.SetUsername(sWho)
            End If

            TempContact.Status = IMContactStatus.IMContactStatusOffline
            TempContact.SetParent(Me)

            MyApp.AllContacts.Add(TempContact, IMNetworkType.IMNetworkTypeAOLICQ)
            MyApp.MyContacts.Add(TempContact, IMNetworkType.IMNetworkTypeAOLICQ)
            TempContact.mDisplayName = sWho

            MyApp.GetRenamed(TempContact)

            If MyApp.GetGroup(sGroupName) Is Nothing = False Then
                MyApp.AddContactToGroupLocal(TempContact.GetIMC, sGroupName)
            End If

            If AOLAddedContacts.Contains(TempContact.Username.ToLower) Then
                'Sacar user de la lista de los en espera de add ok
                AOLAddedContacts.Remove(TempContact.Username.ToLower)
                MyApp.RaiseAddOk(TempContact.GetIMC)
            Else
                MyApp.RaiseContactReceivedToMyContacts(TempContact.GetIMC)
                MyApp.RaiseContactReceivedToGroup(TempContact.GetIMC, sGroupName)
            End If

        Catch ex As Exception
            Types.NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", MyApp.cRef.ToString, ex)
        End Try

    End Sub

    Private Sub AOL_IMChatReceived(ByVal sChatId As String, ByVal sWho As String, ByVal sMsg As String) Handles AOL.IMChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_IMChatReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub AOL_IMChatTypingReceived(ByVal sChatId As String, ByVal sWho As String) Handles AOL.IMChatTypingReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_IMChatReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub AOL_IMInTheirList(ByVal sWho As String) Handles AOL.IMInTheirList
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_IMInTheirList sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeAOLICQ) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)
        Else
            Dim newContact As New IMAOLContact
            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.SetParent(Me)
            ' Only the AOL handler renames a new contact here, once it is in AllContacts, where
            ' GetRenamed finds its IMContact.
            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeAOLICQ)
            MyApp.GetRenamed(newContact)

            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)
        End If

        MyApp.RaiseContactReceivedToHisContacts(FoundIMC)

    End Sub

    ''' <summary>
    ''' Same as MSN_IMUserReceived, for AOL, with link conversion added and log type 150.
    ''' </summary>
    Private Sub AOL_IMUserReceived(ByVal sWho As String, ByVal sMsg As String) Handles AOL.IMUserReceived
        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeAOLICQ) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)

        Else

            If MyApp.AOLnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted Then
                Exit Sub
            Else
                Dim newContact As New IMAOLContact
                newContact.SetUsername(sWho)
                newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
                newContact.SetParent(Me)
                MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeAOLICQ)

                FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)

            End If

        End If

        ' Runs on the raw text before Types.LimpiarHTMLReceived, since it looks for an a href tag.
        ' A message holding a link ends up as just the bracketed target.
        sMsg = ConvertirLinksHTML(sMsg)
        sMsg = Types.LimpiarHTMLReceived(sMsg)

        Me.SaveToLog(150, _
                        FoundIMC.id, FoundIMC.Username, "Message Received", sMsg, _
                        False)


        MyApp.RaiseMessageReceived(FoundIMC, sMsg, False, DateTime.Now)

    End Sub

    Private Sub AOL_IMUserTypingReceived(ByVal sWho As String) Handles AOL.IMUserTypingReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_IMUserTypingReceived sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact = Nothing
        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeAOLICQ) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)
        End If
        If Not FoundIMC Is Nothing Then
            MyApp.RaiseIsTypingReceived(FoundIMC, True)
            DirectCast(FoundIMC.GetIMCI, IMAOLContact).IsTypingReceived()
        End If

    End Sub

    ''' <summary>
    ''' Same reason mapping as MSN_LostConnection. Setting bLostAOL stops polling of this connection
    ''' until CreateManager clears it.
    ''' </summary>
    Private Sub AOL_LostConnection(ByVal iReason As Integer) Handles AOL.LostConnection
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_LostConnection iReason {1}", MyApp.cRef.ToString, iReason.ToString)
        bLostAOL = True
        AOLStatus = IMUserStatus.IMUserStatusOffline

        If Not bAOLOnline Then
            Select Case iReason
                Case 1
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeAOLICQ, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
                Case 3
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeAOLICQ, IMErrorCode.IMErrorCode_ConnectingTooFast, "You are trying to connect too frequently")
                Case 2
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeAOLICQ, IMErrorCode.IMErrorCode_ServerRefused, "Username or password incorrect.")
                Case Else
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeAOLICQ, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
            End Select
        Else
            Select Case iReason
                Case 0
                    'Log on failed because someone else logged on with this ID
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeAOLICQ, IMErrorCode.IMErrorCode_DuplicatedLogin)
                Case Else
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeAOLICQ, IMErrorCode.IMErrorCode_NetworkError)
            End Select
        End If

    End Sub

    Private Sub AOL_Online() Handles AOL.Online
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_Online", MyApp.cRef.ToString)

        If Not Me.bAOLOnline Then
            bAOLOnline = True
            RaiseEvent Connected(IMNetworkType.IMNetworkTypeAOLICQ)
        End If

        MyApp.RaisePublicNetworkContactListCompleted(IMNetworkType.IMNetworkTypeAOLICQ)

    End Sub

    ''' <summary>
    ''' Same double update as YHO_StatusChanged, with no empty-name fallback.
    ''' </summary>
    Private Sub AOL_StatusChanged(ByVal sWho As String, ByVal iNewStatus As Integer, ByVal sMessage As String, ByVal sFriendlyName As String) Handles AOL.StatusChanged
        'Este tambien considerar los timers...
        'No timers lets
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_StatusChanged sWho {1} iNewStatus {2} sMessage {3} sFriendlyName {4}", MyApp.cRef.ToString, sWho, iNewStatus.ToString, sMessage, sFriendlyName)

        Dim changed As Boolean = False
        Dim FoundIMC As IMContact = Nothing

        If MyApp.MyContacts.Exists(sWho, IMNetworkType.IMNetworkTypeAOLICQ) Then

            FoundIMC = MyApp.MyContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)

            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMAOLContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMAOLContact))

        End If

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeAOLICQ) Then

            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeAOLICQ)

            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMAOLContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMAOLContact))

        End If

        If changed Then
            MyApp.RaiseStatusChanged(FoundIMC)
        End If

    End Sub

    Private Sub AOL_UserJoinedChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles AOL.UserJoinedChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_UserJoinedChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub AOL_UserLeftChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles AOL.UserLeftChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} AOL_UserLeftChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

#End Region

#Region " JAB Callbacks "
    ''' <summary>
    ''' Same flow as AOL_AuthorizationRequestReceived, for JAB, with the JAB policy and
    ''' authorization value. An empty friendly name is kept as is.
    ''' </summary>
    Private Sub JAB_AuthorizationRequestReceived(ByVal sWho As String, ByVal sFriendlyName As String) Handles JAB.AuthorizationRequestReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_AuthorizationRequestReceived swho {1} sFriendlyName {2}", MyApp.cRef.ToString, sWho, sFriendlyName)

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeJabber) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)
        Else
            Dim newContact As New IMJabberContact
            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.SetParent(Me)
            newContact.mDisplayName = sFriendlyName
            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeJabber)
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)
        End If

        If MyApp.JABnetwPolicy <> PublicNetworkAccountPolicy.AddAndChatRestricted Then
            If MyApp.iConnectedUser.GetAuthorizationValue(IMNetworkType.IMNetworkTypeJabber) Then
                MyApp.RaiseAuthReceived(FoundIMC.GetIMCI)
            Else
                FoundIMC.AuthorizationRequestAccept()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as AOL_ContactReceived, using JABGroups, JABAddedContacts and IMJabberContact.
    ''' </summary>
    Private Sub JAB_ContactReceived(ByVal sWho As String, ByVal sGroupName As String) Handles JAB.ContactReceived
        'This when we log in or receive the contact list, it's called when the contact it's received from the server
        'to move to a new position

        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_ContactReceived swho {1} sGroupName {2}", MyApp.cRef.ToString, sWho, sGroupName)

        Try

            If Not Me.bJABOnline Then
                bJABOnline = True
                RaiseEvent Connected(IMNetworkType.IMNetworkTypeJabber)
            End If

            'Yo distingo esto, si el servidor me manda que esta en "" no grupo o una lista de contactos
            'pondre "" y nuca una Lista de contactos... :)
            If sGroupName = "Contact List" Or sGroupName = "Lista de Contactos" Then
                sGroupName = ""
            End If

            Dim OpenGroup As IMGroup = MyApp.GetGroup(sGroupName)

            If OpenGroup Is Nothing Then
                OpenGroup = MyApp.AddGroup(sGroupName)
                MyApp.RaiseGroupReceived(sGroupName)
            End If

            If Not JABGroups.ContainsKey(sGroupName) Then
                JABGroups.Add(sGroupName, OpenGroup)
            End If

            Dim TempContact As IMJabberContact = MyApp.cAllContacts(sWho, IMNetworkType.IMNetworkTypeJabber)

            If TempContact Is Nothing Then
                TempContact = New IMJabberContact
                TempContact.SetUsername(sWho)
            End If

            TempContact.Status = IMContactStatus.IMContactStatusOffline
            TempContact.SetParent(Me)

            MyApp.AllContacts.Add(TempContact, IMNetworkType.IMNetworkTypeJabber)
            MyApp.MyContacts.Add(TempContact, IMNetworkType.IMNetworkTypeJabber)
            TempContact.mDisplayName = sWho

            MyApp.GetRenamed(TempContact)

            If MyApp.GetGroup(sGroupName) Is Nothing = False Then
                MyApp.AddContactToGroupLocal(TempContact.GetIMC, sGroupName)
            End If

            If JABAddedContacts.Contains(TempContact.Username.ToLower) Then
                'Sacar user de la lista de los en espera de add ok
                JABAddedContacts.Remove(TempContact.Username.ToLower)
                MyApp.RaiseAddOk(TempContact.GetIMC)

            Else
                MyApp.RaiseContactReceivedToMyContacts(TempContact.GetIMC)
                MyApp.RaiseContactReceivedToGroup(TempContact.GetIMC, sGroupName)
            End If

        Catch ex As Exception
            Types.NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", MyApp.cRef.ToString, ex)
        End Try

    End Sub

    Private Sub JAB_IMChatReceived(ByVal sChatId As String, ByVal sWho As String, ByVal sMsg As String) Handles JAB.IMChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_IMChatReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub JAB_IMChatTypingReceived(ByVal sChatId As String, ByVal sWho As String) Handles JAB.IMChatTypingReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_IMChatTypingReceived sChatId {1} sWho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    ''' <summary>
    ''' Same as MSN_IMInTheirList, for JAB.
    ''' </summary>
    Private Sub JAB_IMInTheirList(ByVal sWho As String) Handles JAB.IMInTheirList
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_IMInTheirList sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeJabber) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)
        Else
            Dim newContact As New IMJabberContact
            newContact.SetUsername(sWho)
            newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
            newContact.SetParent(Me)
            MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeJabber)

            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)
        End If

        MyApp.RaiseContactReceivedToHisContacts(FoundIMC)
    End Sub

    ''' <summary>
    ''' Same as MSN_IMUserReceived, with the JAB policy and log type 165; there is no link
    ''' conversion.
    ''' </summary>
    Private Sub JAB_IMUserReceived(ByVal sWho As String, ByVal sMsg As String) Handles JAB.IMUserReceived
        Dim FoundIMC As IMContact

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeJabber) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)
        Else
            If MyApp.JABnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted Then
                Exit Sub
            Else
                Dim newContact As New IMJabberContact
                newContact.SetUsername(sWho)
                newContact.SetStatus(IMContactStatus.IMContactStatusOffline)
                newContact.SetParent(Me)
                MyApp.AllContacts.Add(newContact, IMNetworkType.IMNetworkTypeJabber)
                FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)
            End If
        End If

        sMsg = Types.LimpiarHTMLReceived(sMsg)
        Me.SaveToLog(165, _
                        FoundIMC.id, FoundIMC.Username, "Message Received", sMsg, _
                        False)


        MyApp.RaiseMessageReceived(FoundIMC, sMsg, False, DateTime.Now)
    End Sub

    ''' <summary>
    ''' Same as MSN_IMUserTypingReceived; the cast here expects an IMJabberContact.
    ''' </summary>
    Private Sub JAB_IMUserTypingReceived(ByVal sWho As String) Handles JAB.IMUserTypingReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_IMUserTypingReceived sWho {1}", MyApp.cRef.ToString, sWho)

        Dim FoundIMC As IMContact = Nothing

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeJabber) Then
            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)
        End If
        If Not FoundIMC Is Nothing Then
            MyApp.RaiseIsTypingReceived(FoundIMC, True)
            DirectCast(FoundIMC.GetIMCI, IMJabberContact).IsTypingReceived()
        End If
    End Sub

    ''' <summary>
    ''' Same reason mapping as MSN_LostConnection. Setting bLostJAB stops polling of this connection
    ''' until CreateManager clears it.
    ''' </summary>
    Private Sub JAB_LostConnection(ByVal iReason As Integer) Handles JAB.LostConnection
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_LostConnection iReason {1}", MyApp.cRef.ToString, iReason.ToString)
        bLostJAB = True
        JABStatus = IMUserStatus.IMUserStatusOffline

        If Not bJABOnline Then
            Select Case iReason
                Case 1
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeJabber, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
                Case 3
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeJabber, IMErrorCode.IMErrorCode_ConnectingTooFast, "You are trying to connect too frequently")
                Case 2
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeJabber, IMErrorCode.IMErrorCode_ServerRefused, "Username or password incorrect.")
                Case Else
                    RaiseEvent ConnectionFailed(IMNetworkType.IMNetworkTypeJabber, IMErrorCode.IMErrorCode_NetworkError, "A network error has occurred")
            End Select
        Else
            Select Case iReason
                Case 0
                    'Log on failed because someone else logged on with this ID
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeJabber, IMErrorCode.IMErrorCode_DuplicatedLogin)
                Case Else
                    RaiseEvent Disconnected(IMNetworkType.IMNetworkTypeJabber, IMErrorCode.IMErrorCode_NetworkError)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Same as MSN_Online, for JAB.
    ''' </summary>
    Private Sub JAB_Online() Handles JAB.Online
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_Online", MyApp.cRef.ToString)

        If Not Me.bJABOnline Then
            bJABOnline = True
            RaiseEvent Connected(IMNetworkType.IMNetworkTypeJabber)
        End If

        MyApp.RaisePublicNetworkContactListCompleted(IMNetworkType.IMNetworkTypeJabber)

    End Sub

    ''' <summary>
    ''' Same double update as YHO_StatusChanged, for JAB.
    ''' </summary>
    Private Sub JAB_StatusChanged(ByVal sWho As String, ByVal iNewStatus As Integer, ByVal sMessage As String, ByVal sFriendlyName As String) Handles JAB.StatusChanged
        'Este tambien considerar los timers...
        'No timers lets
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_StatusChanged sWho {1} iNewStatus {2} sMessage {3} sFriendlyName {4}", MyApp.cRef.ToString, sWho, iNewStatus.ToString, sMessage, sFriendlyName)

        Dim changed As Boolean = False
        Dim FoundIMC As IMContact = Nothing

        If MyApp.MyContacts.Exists(sWho, IMNetworkType.IMNetworkTypeJabber) Then

            FoundIMC = MyApp.MyContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)

            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMJabberContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMJabberContact))

        End If

        If MyApp.AllContacts.Exists(sWho, IMNetworkType.IMNetworkTypeJabber) Then

            FoundIMC = MyApp.AllContacts.GetContact(sWho, IMNetworkType.IMNetworkTypeJabber)

            If libPurpContactStatus2SDK(iNewStatus) <> FoundIMC.Status Or sFriendlyName <> FoundIMC.DisplayName Then
                FoundIMC.SetStatus(libPurpContactStatus2SDK(iNewStatus))
                changed = True
            End If

            DirectCast(FoundIMC.GetIMCI, IMJabberContact).mDisplayName = sFriendlyName

            MyApp.GetRenamed(DirectCast(FoundIMC.GetIMCI, IMJabberContact))

        End If

        If changed Then
            MyApp.RaiseStatusChanged(FoundIMC)
        End If

    End Sub

    Private Sub JAB_UserJoinedChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles JAB.UserJoinedChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_UserJoinedChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

    Private Sub JAB_UserLeftChatReceived(ByVal sChatId As String, ByVal sWho As String) Handles JAB.UserLeftChatReceived
        Types.NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} JAB_UserLeftChatReceived sChatId {1} swho {2}", MyApp.cRef.ToString, sChatId, sWho)

    End Sub

#End Region

#Region " Legacy Support "

    ''' <summary>
    ''' When the text contains an &lt;a href ...&gt; tag anywhere, the whole message is replaced by
    ''' the text between the first pair of double quotes, wrapped in brackets, and everything else
    ''' is dropped. For example, say &lt;a href="x"&gt;here&lt;/a&gt; becomes [x]. Text without such
    ''' a tag, or without a double quote, is returned unchanged.
    ''' </summary>
    Private Function ConvertirLinksHTML(ByVal msg As String) As String
        Dim href() As String
        Dim quote As Char
        Dim finalMsg As String

        finalMsg = msg
        quote = ControlChars.Quote

        ' IgnoreCase lets an upper-case A HREF tag match too. Any text between href and the
        ' closing bracket is accepted.
        If Regex.Match(msg, "<a href([^>]*)>", RegexOptions.IgnoreCase).Success Then
            href = msg.Split(quote)
            ' The first double quote anywhere in the message counts, even one before the tag. For
            ' example, He said "hi" followed by a link tag yields [hi]. A message that starts with
            ' a quote splits into an empty first piece, so index 1 is still the text after that
            ' quote.
            If href.Length > 1 Then finalMsg = "[" + href(1) + "]"
        End If

        Return finalMsg

    End Function

#End Region

End Class

' Keeps a registry of IMContact objects indexed twice: by network and username in iContacts, and
' by network and id in iContactsById. Add wraps a contact interface with ConvertContact and writes
' the result into both indexes, and each Remove overload deletes it from both. Item and ItemIMCI
' look contacts up through FindItem, which picks an index from the runtime type of the lookup
' value. Item relies on Parent having been set, because it reports an invalid network through that
' IMApp.
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

<ComVisible(True)> _
<ComClass()> _
<ProgId("IMContacts_NET.IMContacts")> _
Public Class IMContacts
    ''' <summary>
    ''' Each key is the network enum's numeric text, a colon and the username, so a username can
    ''' appear once per network; Add stores the username in the case it is given.
    ''' </summary>
    Friend iContacts As New Dictionary(Of String, IMContact)
    ''' <summary>
    ''' Uses the same key scheme with the numeric id, kept as a string, so every lookup must build
    ''' its key with the same concatenation.
    ''' </summary>
    Friend iContactsById As New Dictionary(Of String, IMContact)
    Private iInstance As Int32
    Private iParent As IMApp

    ''' <summary>Returns the main application.</summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ParentApp() As IMApp
        Get
            Try
                Return iParent
            Catch ex As Exception
                Types.NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString, ex)
            End Try
        End Get
    End Property
    Friend WriteOnly Property Parent() As IMApp
        Set(ByVal value As IMApp)
            iParent = value
        End Set
    End Property

    Friend ReadOnly Property Contacts() As Dictionary(Of String, IMContact).ValueCollection
        Get
            Return iContacts.Values
        End Get
    End Property

    ''' <summary>Returns the number of contacts avaible in the list</summary>
    ''' <value>Integer</value>
    ReadOnly Property Count() As Integer
        Get
            Return Contacts.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the contacts in the username index, which lets COM and For Each callers walk the
    ''' list.
    ''' </summary>
    Public Overridable Function GetEnumerator() As System.Collections.IEnumerator
        Return iContacts.Values.GetEnumerator
    End Function
    Sub New()
    End Sub

    ''' <summary>Returns a list of contacts. If given a network type, will filter the list and show only those in the given network.</summary>
    Public Function Item(ByVal UsernameOrID As Object, Optional ByVal netType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate) As IMContact
        Item = Nothing
        ' Every key holds exactly one network's value, so no single lookup can match
        ' IMNetworkTypeAll; that value is reported as an invalid call and raised instead.
        If netType = IMNetworkType.IMNetworkTypeAll Then
            iParent.ErrorInvalidCall()
            Err.Raise(iParent.LastError, , iParent.LastErrorMsg)
        Else
            Item = FindItem(UsernameOrID, netType)
        End If
    End Function
    Friend Function ItemIMCI(ByVal UsernameOrID As Object, Optional ByVal netType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate) As _IMContactInterface
        ItemIMCI = Nothing
        Dim FilteredContact As IMContact
        FilteredContact = FindItem(UsernameOrID, netType)
        If Not FilteredContact Is Nothing Then
            ItemIMCI = FilteredContact.GetIMCI
        End If
    End Function
    Friend Function containsKey(ByVal key As String) As Boolean
        Return iContacts.ContainsKey(key)
    End Function
    Friend Function containsKeyById(ByVal key As String) As Boolean
        Return iContactsById.ContainsKey(key)
    End Function
    Friend Function Exists(ByVal username As String, ByVal network As IMNetworkType) As Boolean
        Return iContacts.ContainsKey(network & ":" & username)
    End Function
    Friend Function Exists(ByVal id As Integer, ByVal network As IMNetworkType) As Boolean
        Return iContactsById.ContainsKey(network & ":" & id.ToString)
    End Function
    Friend Function FindItem(ByVal UsernameOrID As Object, Optional ByRef netType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate) As IMContact
        FindItem = Nothing
        ' The key is built before the type check. An Integer goes to the id index; any other type,
        ' such as Long or Short, returns Nothing.
        Dim v As String = netType & ":" & CStr(UsernameOrID)
        Select Case VarType(UsernameOrID)
            Case vbInteger
                If iContactsById.ContainsKey(v) Then
                    FindItem = iContactsById(v)
                End If
            Case vbString
                ' The lower-cased key is tried first, then the key as given, so "Alice" finds an
                ' entry stored under "alice" or under "Alice".
                If iContacts.ContainsKey(v.ToLower) Then
                    FindItem = iContacts(v.ToLower)
                ElseIf iContacts.ContainsKey(v) Then
                    FindItem = iContacts(v)
                End If
            Case Else
        End Select
    End Function
    Friend Sub Add(ByVal imc2 As _IMContactInterface, Optional ByVal netType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate)
        Dim imc As IMContact = ConvertContact(imc2)
        Dim idKey As String = netType & ":" & imc.id
        Dim key As String = netType & ":" & imc.Username
        ' When a contact is added again with the same id or username, the stored object is
        ' replaced instead of raising a duplicate-key error.
        If Not iContactsById.ContainsKey(idKey) Then
            iContactsById.Add(idKey, imc)
        Else
            iContactsById(idKey) = imc
        End If
        If Not iContacts.ContainsKey(key) Then
            iContacts.Add(key, imc)
        Else
            iContacts(key) = imc
        End If
    End Sub
    ''' <summary>
    ''' Dictionary.Remove returns False for an absent key, so removing an unknown contact changes
    ''' nothing.
    ''' </summary>
    Friend Sub Remove(ByVal imc As _IMContactInterface, Optional ByRef netType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate)
        iContacts.Remove(netType & ":" & imc.Username)
        iContactsById.Remove(netType & ":" & imc.id)
    End Sub
    ''' <summary>
    ''' Takes the network from the contact itself instead of from a parameter.
    ''' </summary>
    Friend Sub Remove(ByVal imc As IMContact)
        iContacts.Remove(imc.NetworkType & ":" & imc.Username)
        iContactsById.Remove(imc.NetworkType & ":" & imc.id)
    End Sub
    ''' <summary>
    ''' Unlike FindItem, these lookups throw KeyNotFoundException when the key is absent. Call Exists
    ''' first.
    ''' </summary>
    Friend Function GetContact(ByVal username As String, ByVal network As IMNetworkType) As IMContact
        Return iContacts(network & ":" & username)
    End Function
    Friend Function GetContact(ByVal id As Integer, ByVal network As IMNetworkType) As IMContact
        Return iContactsById(network & ":" & id.ToString)
    End Function

End Class

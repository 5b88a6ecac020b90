''' <summary>
''' Contract for one contact: sending messages, data, files and typing state, managing its group
''' membership and authorization, exposing its identity and presence, and initializing it either
''' from a search result or from an ID and a parameter string. Many parameters are ByRef, so an
''' implementation may change the caller's variables.
''' </summary>
Interface _IMContactInterface
    Sub SendData(ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False)
    Function SendFile(ByVal filePath As String) As IMFileTransfer
    Sub SendIsTyping(ByVal IsTyping As Boolean)
    Sub SendMessage(ByVal Message As String)
    Function InGroup(ByRef GroupName As String) As Boolean
    Function ParentGroups() As IMGroups
    ''' <summary>
    ''' Unlike the move and removal defaults, the group name here defaults to an empty string.
    ''' </summary>
    Sub AddContact(Optional ByRef GroupName As String = "")
    Sub CopyToGroup(ByRef GroupName As String)
    ''' <summary>
    ''' The default " AllGroups " keeps its surrounding spaces, so a caller passing the bare name
    ''' passes a different string.
    ''' </summary>
    Sub MoveToGroup(ByRef GroupName As String, Optional ByRef szFromGroup As String = " AllGroups ")
    Sub RemoveContact(Optional ByRef GroupName As String = " AllGroups ")
    Sub RemoveFromHisContacts()
    Sub UpdateContactInfo()
    Function VoiceChat() As String
    Function VideoChat() As String
    Function MultiChat(ByVal RoomID As Integer) As String

    Function GetIMC() As IMContact
    Function IsItTyping() As Boolean
    Sub SetTyping(ByRef typ As Boolean)
    Sub Authorize(Optional ByRef bAuthorize As Boolean = True)
    Sub SetRenamed(ByRef RenamedValue As String)
    Sub CleanUp()

    ReadOnly Property GroupChatSupported() As Boolean
    Property DisplayName() As String
    ReadOnly Property Email() As String
    ReadOnly Property FirstName() As String
    ReadOnly Property LastName() As String
    ReadOnly Property id() As Integer
    ReadOnly Property InAllContacts() As Boolean
    ReadOnly Property InHisContacts() As Boolean
    ReadOnly Property InMyContacts() As Boolean
    ReadOnly Property IsAutomaticContact() As Boolean
    ReadOnly Property NetworkType() As IMNetworkType
    ReadOnly Property ParentApp() As IMApp
    ReadOnly Property PendingAuthorization() As Boolean
    Property Status() As IMContactStatus
    ReadOnly Property Username() As String

    'Standard Methods for Init
    Sub InitContactFromSearch(ByRef id As Integer, ByRef Username As String, ByRef Nick As String, ByRef Nombre As String, ByRef Apellido As String, ByRef Email As String, ByRef Sexo As String, ByRef Pais As Short, ByRef Edad As Byte, ByRef Flag As Byte)
    ''' <summary>
    ''' Takes the ID and one Params string, whereas InitContactFromSearch receives each profile
    ''' field as its own ByRef argument.
    ''' </summary>
    Sub InitContact(ByRef ID2 As Integer, ByRef Params As String)
End Interface

Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports SolmeVik
Imports NewMultiFT
Imports System.Collections.Generic
Imports System.Timers
<ComClass()> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("IMApp_NET.IMApp")> _
Public Class IMApp
    ''' <summary>
    ''' Default for Build, which is sent with every login; setting Build overrides it.
    ''' </summary>
    Private Const AppVersion As Short = 2501
    Private Const ONLINE_MESSAGE As Integer = 2040
#Region "General"
    Private bEsperandoForgot As Boolean
    ''' <summary>
    ''' Messages and data parked per contact id until continueUserInfoReceived learns who the sender
    ''' is.
    ''' </summary>
    Private mensajesPendientes As Dictionary(Of Integer, List(Of String))
    Private dataPendientes As Dictionary(Of Integer, List(Of Object()))
    Private userMSP As String
    Private passMSP As String
#End Region

#Region "Gestor de Autorizaciones"
    ''' <summary>
    ''' Bandera que indica si se debe validar por autorización de manager
    ''' </summary>
    Private bAutManager As Boolean
#End Region

#Region "Objetos InteropServices"
    ''' <summary>
    ''' Reference number written into every log line to tell instances apart.
    ''' </summary>
    Friend cRef As Integer
#End Region

#Region "Variables Miembro"
    Private lBuild As Int32
    Private TCPGateway As String
    Private BackupTCPGateway As String
    Private LoginServer As String
    Private BackupLoginServer As String
    Private TunelServer As String
    Friend iUsername As String
    Private iPwd As String
    Private Serial As String
    Friend Serial2 As String
    Private WithEvents Server As TESecurity
    Private iFTMngr As CFTMgr
    Private TEID As Int32
    Private LocIP As Int32
    Friend WebSer As String
    Private WebSerRes As Int32
    Private iConnected As Boolean
    Friend iStatus As Int16
    Friend iSettings As IMSettings
    Friend iConnectedUser As IMUserProfile
    Friend iConnectedPolicy As IMUserPolicy
    Private iAllContacts As IMContacts
    Private iMyContacts As IMContacts
    Private iCLDone As Boolean
    Private iSearchResult As IMContacts
    Private iUnContacts As Dictionary(Of Int32, IMUnknownContact)
    Private iPersonasRoot As Int32
    Private iAllFileTransfers As Dictionary(Of String, IMFileTransfer)
    Private iLastError As String
    Private iAllGroups As Dictionary(Of Int32, IMGroup)
    Private iAllGroupsByName As Dictionary(Of String, IMGroup)
    Private disconnecting As Boolean
    ''' <summary>
    ''' Lowercased usernames of pending private adds, mapped to their target group, until the server
    ''' answers.
    ''' </summary>
    Private SearchUsers As Dictionary(Of String, String)
    Private lId As Int32 'Id del idioma
    '---------NP Policies------------------
    Friend AOLnetwPolicy As PublicNetworkAccountPolicy
    Friend MSNnetwPolicy As PublicNetworkAccountPolicy
    Friend YHOnetwPolicy As PublicNetworkAccountPolicy
    Friend JABnetwPolicy As PublicNetworkAccountPolicy
    Friend SMSnetwPolicy As PublicNetworkAccountPolicy

    ''' <summary>
    ''' Lowercased usernames that have asked for authorization; AddContact authorizes them when they
    ''' are added back.
    ''' </summary>
    Friend PendientesAutorizacion As List(Of String)
    '---------------------------------------

    Private lastConn As Integer
    Private bConnecting As Boolean
    Friend IntListCompleted As Boolean
    Friend AimListCompleted As Boolean
    Friend MsnListCompleted As Boolean
    Friend JabListCompleted As Boolean
    Friend YhoListCompleted As Boolean
    Friend SmsListCompleted As Boolean
    Friend MspListCompleted As Boolean
    Friend SerialInicializado As Boolean
    'Define si el motor se conecto al sitio de produccion (5.0) o no(4.0x).
    'Esto se hace pues hay que chequear los 2 server(v4 y v5)
    Private EsCincoCero As Boolean

    Private bAddressSeteado As Boolean

    Friend Function GetTID() As Int32
        Return TEID
    End Function

    ''' <summary>
    ''' Always False, and the setter discards the value.
    ''' </summary>
    Public Property GroupChatSupported() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

#End Region

    Private iConnectionMode As ConnectionMode = NorviTro.ConnectionMode.TCP
#Region "Accounts Management"
    WithEvents iIntegrationManager As IMIntegrationManager
#End Region

#Region "Accounts Management Variables"
    Private iHTTPProxyAddress As String
    Private iHTTPProxyPort As Int16
    Private iHTTPProxyUsername As String
    Private iHTTPProxyPassword As String
    ''' <summary>
    ''' Username mapped to the group chosen in AddContact, consumed by RaiseAddOk.
    ''' </summary>
    Private gruposContactosAgregados As Dictionary(Of String, String)
#End Region


    Private iMyDisplayPicVersion As Int16 = 1

#Region "Events"
    Public Event Connected()
    Public Event MessageReceived(ByVal contact As IMContact, ByVal Message As String, ByVal SentOffline As Boolean, ByVal SentDate As DateTime)
    Public Event DataReceived(ByVal contact As IMContact, ByVal Name As String, ByRef Data As Object, ByVal SentOffline As Boolean, ByVal SentDate As DateTime)
    Public Event MultipersonChatRequestReceived(ByVal contact As IMContact, ByVal url As String, ByVal RoomID As Integer)
    Public Event PublicNetworkContactListCompleted(ByRef network As IMNetworkType)
    Public Event FileTransferRequestReceived(ByVal contact As IMContact, ByVal FileTransfer As IMFileTransfer)
    Public Event FileTransferRequestAccepted(ByVal contact As IMContact, ByVal FileTransfer As IMFileTransfer)
    Public Event FileTransferFailed(ByVal contact As IMContact, ByVal FileTransfer As IMFileTransfer)
    Public Event FileTransferRequestDenied(ByVal contact As IMContact, ByVal FileTransfer As IMFileTransfer)
    Public Event FileTransferCompleted(ByVal contact As IMContact, ByVal FileTransfer As IMFileTransfer)
    Public Event FileTransferCanceled(ByVal contact As IMContact, ByVal FileTransfer As IMFileTransfer)
    Public Event ForgotPasswordOk()
    Public Event ForgotPasswordFailed()
    Public Event IsTypingReceived(ByVal contact As IMContact, ByVal IsTyping As Boolean)
    Public Event StatusChanged(ByVal contact As IMContact)
    Public Event SearchCompleted()
    Public Event GroupReceived(ByVal GroupName As String)
    Public Event ContactListCompleted()
    Public Event ContactReceivedToGroup(ByVal contact As IMContact, ByRef GroupName As String)
    Public Event ContactReceivedToMyContacts(ByVal contact As IMContact)
    Public Event ContactReceivedToHisContacts(ByVal contact As IMContact)
    Public Event ContactRemovedFromMyContacts(ByVal contact As IMContact)
    Public Event ContactRemovedFromHisContacts(ByVal contact As IMContact)
    Public Event VideoChatRequestReceived(ByRef contact As IMContact, ByRef url As String)
    Public Event VoiceChatRequestReceived(ByRef contact As IMContact, ByRef url As String)
    Public Event DisplayPictureChanged(ByVal Contact As IMContact)
    Public Event AddContactSuccessful(ByRef contact As IMContact)
    Public Event AddContactFailed(ByRef Username As String, ByVal Reason As IMErrorCode, ByVal Description As String, ByRef contactType As IMNetworkType)
    Public Event ConnectionLost(ByVal Reason As IMErrorCode)
    Public Event ConnectionFailed(ByVal Reason As IMErrorCode, ByVal Description As String)
    Public Event ServerMessage(ByVal Title As String, ByVal Message As String)
    Public Event PublicNetworkConnected(ByRef network As IMNetworkType)
    Public Event PublicNetworkConnectionFailed(ByRef network As IMNetworkType, ByRef Reason As IMErrorCode, ByRef Description As String)
    Public Event PublicNetworkLostConnection(ByRef network As IMNetworkType, ByVal Reason As IMErrorCode)
    Public Event MessageAckReceived(ByRef contact As IMContact)
    Public Event ContactInformationUpdated(ByRef contact As IMContact)
    Public Event InternalCommandReceived(ByVal cmd As Short, ByVal Params As System.Array)
    Public Event AuthorizationRequestReceived(ByRef contact As IMContact)
    Public Event ManagerAuthorizationResponse(ByVal authorized As Boolean, ByVal usernames As String)
#End Region

#Region "Destination Status"
    Private destAOL As IMUserStatus
    Private destMSN As IMUserStatus
    Private destYHO As IMUserStatus
    Private destJAB As IMUserStatus
    Private destMSP As IMUserStatus
#End Region

    Public Property Build() As Integer
        Get
            Return lBuild
        End Get
        Set(ByVal value As Integer)
            lBuild = value
        End Set
    End Property

    Public Property HTTPProxyAddress() As String
        Get
            Return iHTTPProxyAddress
        End Get
        Set(ByVal value As String)
            iHTTPProxyAddress = value
        End Set
    End Property

    Public Property HTTPProxyPort() As Short
        Get
            Return iHTTPProxyPort
        End Get
        Set(ByVal value As Short)
            iHTTPProxyPort = value
        End Set
    End Property

    Public Property HTTPProxyUsername() As String
        Get
            Return iHTTPProxyUsername
        End Get
        Set(ByVal value As String)
            iHTTPProxyUsername = value
        End Set
    End Property

    Public Property HTTPProxyPassword() As String
        Get
            Return iHTTPProxyPassword
        End Get
        Set(ByVal value As String)
            iHTTPProxyPassword = value
        End Set
    End Property

    Public Property ConnectionMode() As ConnectionMode
        Get
            Return iConnectionMode
        End Get
        Set(ByVal value As ConnectionMode)
            iConnectionMode = value
        End Set
    End Property

    Friend Property LastError() As IMErrorCode
        Get
            Return errLastError
        End Get
        Set(ByVal value As IMErrorCode)
            errLastError = value
        End Set
    End Property

    ''' <summary>
    ''' Readable while offline in serverless mode; otherwise a session is required.
    ''' </summary>
    Public ReadOnly Property Settings() As IMSettings
        Get
            If Not bUnconnected Then
                If Not iConnected Then
                    ErrorNotConnected()
                    Err.Raise(errLastError, , iLastError)
                    Exit Property
                End If
            End If
            Return iSettings
        End Get
    End Property

    Public ReadOnly Property AllGroups() As IMGroups
        Get
            If Not bUnconnected Then
                If Not iConnected Then
                    ErrorNotConnected()
                    Err.Raise(errLastError, , iLastError)
                    Exit Property
                End If
            End If
            Dim ing As New IMGroups
            ing.Parent = Me
            Dim groupList As New List(Of IMGroup)
            Dim ng As IMGroup
            For Each ng In iAllGroupsByName.Values
                groupList.Add(ng)
            Next
            ing.SetCollection(groupList)
            Return ing
        End Get
    End Property

    Public ReadOnly Property SearchResultContacts() As IMContacts
        Get
            If Not iConnected Then
                ErrorNotConnected()
                Err.Raise(errLastError, , iLastError)
                Exit Property
            End If
            Return iSearchResult
        End Get
    End Property

    Public ReadOnly Property AllContacts() As IMContacts
        Get
            If Not ImOnlineAtAnything() Then
                ErrorNotConnected()
                Err.Raise(errLastError, , iLastError)
                Exit Property
            End If
            Return iAllContacts
        End Get
    End Property

    ''' <summary>
    ''' MSP preconfiguration also allows access without a private session.
    ''' </summary>
    Public ReadOnly Property MyContacts() As IMContacts
        Get
            If Not bUnconnected Then
                If Not iConnected And Not bUsingMSP Then
                    ErrorNotConnected()
                    Err.Raise(errLastError, , iLastError)
                    Return Nothing
                End If
            End If
            Return iMyContacts
        End Get
    End Property

    Public ReadOnly Property LastErrorMsg() As String
        Get
            Return iLastError
        End Get
    End Property

    ''' <summary>
    ''' Only the first key assigned takes effect, and later assignments are ignored while Serial
    ''' holds a value. A key that is not 32 characters long, or that GetRealKey rejects, raises
    ''' InvalidKey and clears Serial so that another key can be tried.
    ''' </summary>
    Public WriteOnly Property Key() As String
        Set(ByVal value As String)
            If Serial = "" Then
                Serial = value
                If Len(Serial) <> 32 Then
                    ErrorInvalidKey()
                    Err.Raise(LastError, , LastErrorMsg)
                    Serial = ""
                    Exit Property
                End If
                Dim realKey As String = GetRealKey(287, Serial, ExtraInfo)
                ' Bit 1 of ExtraInfo selects serverless mode. Many members then skip their
                ' connection checks and work on local collections only.
                If (ExtraInfo And 1) <> 0 Then bUnconnected = True
                If realKey = "" Then
                    ErrorInvalidKey()
                    Err.Raise(LastError, , LastErrorMsg)
                    Serial = ""
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property ConnectedUserProfile() As IMUserProfile
        Get
            If Not bUnconnected Then
                If Not iConnected Then
                    If Not bUsingMSP Then
                        ErrorNotConnected()
                        Err.Raise(errLastError, , iLastError)
                        Exit Property
                    End If
                End If
            End If
            ' In serverless or MSP mode, the first read builds the profile through InitAll, which
            ' also resets all contacts, groups and settings.
            If iConnectedUser Is Nothing And (bUnconnected Or bUsingMSP) Then InitAll()
            Return iConnectedUser
        End Get
    End Property

    Public ReadOnly Property ConnectedUserPolicy() As IMUserPolicy
        Get
            If Not bUnconnected Then
                If Not iConnected Then
                    ErrorNotConnected()
                    Err.Raise(errLastError, , iLastError)
                    Exit Property
                End If
            End If
            Return iConnectedPolicy
        End Get
    End Property

    ''' <summary>
    ''' One address serves as the gateway, the login server, both of their backups and the tunnel
    ''' server, replacing the constructor's backup defaults. Connect and RegisterAndConnect throw
    ''' until it has been set, and it cannot change while connected.
    ''' </summary>
    Public Property ServerAddress() As String
        Get
            Return LoginServer
        End Get
        Set(ByVal value As String)
            If iConnected Then Throw New InvalidCallException("You cannot change server address while you are connected")
            bAddressSeteado = True
            If Trim(value) = "" Then
                ErrorInvalidCall()
                Err.Raise(errLastError, , iLastError)
            Else
                TCPGateway = value
                BackupTCPGateway = value
                LoginServer = value
                BackupLoginServer = value
                TunelServer = value
            End If
        End Set
    End Property

    Friend ReadOnly Property AllFT() As Dictionary(Of String, IMFileTransfer)
        Get
            Return iAllFileTransfers
        End Get
    End Property

    ''' <summary>
    ''' Created on first use, on the first local IP at port 9213, with the tunnel server at port
    ''' 9212. Any exception is logged and the property returns Nothing, so callers see Nothing
    ''' instead of an exception.
    ''' </summary>
    Friend ReadOnly Property FTMngr() As CFTMgr
        Get
            Try
                If iFTMngr Is Nothing Then
                    iFTMngr = New CFTMgr
                    With iFTMngr
                        .Init(AuxUtils.IP2String(AuxUtils.LocalIP(0)), 9213S, AuxUtils.IP2String(AuxUtils.ResolveIP(TunelServer)), 9212S, 4S)
                    End With
                End If
                Return iFTMngr
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "{0}", ex)
            End Try
            Return Nothing
        End Get
    End Property

    Friend ReadOnly Property PersonasRoot() As Integer
        Get
            Return iPersonasRoot
        End Get
    End Property

    Friend ReadOnly Property isConnected() As Boolean
        Get
            Return iConnected
        End Get
    End Property

    Public Shared ReadOnly Property Version() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no key has been set. Access requires bit 8 of ExtraInfo, and InitKey
    ''' runs first if lastTime is still 0.
    ''' </summary>
    Public ReadOnly Property InternalObject() As cInternalObject
        Get
            If Serial <> "" Then
                If lastTime = 0 Then InitKey()
                If bAllowInternalObject Then
                    Return GetInternalObject()
                Else
                    ErrorNotAllowed()
                    Err.Raise(LastError, , LastErrorMsg)
                End If
            End If
            Return Nothing
        End Get
    End Property

    Friend WriteOnly Property ContactListCachePath() As String
        Set(ByVal value As String)
            sCacheDirectory = value
        End Set
    End Property

    Friend Function Unconnected() As Boolean
        Return bUnconnected
    End Function

    Friend Sub RaisePublicNetworkConnectionFailed(ByRef network As IMNetworkType, ByRef Reason As IMErrorCode, ByRef Description As String)
        Try
            loguearCLCompleted(network)
            RaiseEvent PublicNetworkConnectionFailed(network, Reason, Description)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' In serverless mode, "online" means that at least one of the AOL, Jabber, Yahoo! or MSN
    ''' managers exists. Otherwise a private session or MSP preconfiguration counts.
    ''' </summary>
    Friend Function ImOnlineAtAnything() As Boolean
        Dim ret As Boolean = False
        If Not bUnconnected Then
            If iConnected Then
                ret = True
            ElseIf bUsingMSP Then
                ret = True
            End If
        Else
            ret = True
            If iIntegrationManager.AOL Is Nothing And iIntegrationManager.JAB Is Nothing And iIntegrationManager.YHO Is Nothing And iIntegrationManager.MSN Is Nothing Then
                ret = False
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' All is not a single status and raises InvalidCall. Without an integration manager, every
    ''' public network reads as offline.
    ''' </summary>
    Public Function GetStatus(Optional ByVal network As IMNetworkType = IMNetworkType.IMNetworkTypePrivate) As IMUserStatus
        Dim ret As IMUserStatus
        If network = IMNetworkType.IMNetworkTypePrivate Then
            ret = CType(iStatus, IMUserStatus)
        ElseIf network = IMNetworkType.IMNetworkTypeAll Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
        ElseIf iIntegrationManager Is Nothing Then
            ret = IMUserStatus.IMUserStatusOffline
        Else
            ret = iIntegrationManager.GetStatus(network)
        End If
        Return ret
    End Function

    Friend Sub ForceStatus(ByRef NewStatus As IMUserStatus)
        iStatus = CShort(NewStatus)
        If NewStatus <> IMUserStatus.IMUserStatusOffline Then iConnected = True
    End Sub

    ''' <summary>
    ''' Private or All changes the private status. All also applies the status to every public
    ''' network that is enabled in the profile and not offline, by calling this method again with
    ''' that network. Going offline ends all public network sessions and posts a logout, and that
    ''' block also runs inside each of those nested calls.
    ''' </summary>
    Public Sub SetStatus(ByVal NewStatus As IMUserStatus, Optional ByVal network As IMNetworkType = IMNetworkType.IMNetworkTypePrivate)
        NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} {1} {2}", cRef.ToString, NewStatus.ToString, network.ToString)
        Dim bEnabled As Boolean
        Dim szPass, szUser As String
        Dim bAuth As Boolean
        ' In serverless mode, a public network may change status without a private session.
        If Not bUnconnected Or network = IMNetworkType.IMNetworkTypePrivate Then
            If Not iConnected And Not bConnecting Then
                ErrorNotConnected()
                Err.Raise(errLastError, , iLastError)
                Exit Sub
            End If
        End If
        If network = IMNetworkType.IMNetworkTypePrivate Or network = IMNetworkType.IMNetworkTypeAll Then
            If Not bUnconnected Then
                pSetStatus(CShort(NewStatus), iConnectedUser.StatusText)
                iStatus = CShort(NewStatus)
            End If
        End If
        szUser = ""
        szPass = ""
        bEnabled = False
        If network <> IMNetworkType.IMNetworkTypePrivate Then
            If network = IMNetworkType.IMNetworkTypeAll Then
                bAuth = iIntegrationManager.bAOLAuth
                ConnectedUserProfile.GetPublicNetworkAccount(IMNetworkType.IMNetworkTypeAOLICQ, szUser, szPass, bEnabled, bAuth)
                If bEnabled And GetStatus(IMNetworkType.IMNetworkTypeAOLICQ) <> IMUserStatus.IMUserStatusOffline Then SetStatus(NewStatus, IMNetworkType.IMNetworkTypeAOLICQ)
                bAuth = iIntegrationManager.bYHOAuth
                ConnectedUserProfile.GetPublicNetworkAccount(IMNetworkType.IMNetworkTypeYHO, szUser, szPass, bEnabled, bAuth)
                If bEnabled And GetStatus(IMNetworkType.IMNetworkTypeYHO) <> IMUserStatus.IMUserStatusOffline Then SetStatus(NewStatus, IMNetworkType.IMNetworkTypeYHO)
                bAuth = iIntegrationManager.bMSNAuth
                ConnectedUserProfile.GetPublicNetworkAccount(IMNetworkType.IMNetworkTypeMSN, szUser, szPass, bEnabled, bAuth)
                If bEnabled And GetStatus(IMNetworkType.IMNetworkTypeMSN) <> IMUserStatus.IMUserStatusOffline Then SetStatus(NewStatus, IMNetworkType.IMNetworkTypeMSN)
                bAuth = iIntegrationManager.bJABAuth
                ConnectedUserProfile.GetPublicNetworkAccount(IMNetworkType.IMNetworkTypeJabber, szUser, szPass, bEnabled, bAuth)
                If bEnabled And GetStatus(IMNetworkType.IMNetworkTypeJabber) <> IMUserStatus.IMUserStatusOffline Then SetStatus(NewStatus, IMNetworkType.IMNetworkTypeJabber)
            Else
                ' A public network that is offline cannot be given a status this way;
                ' PublicNetworkConnect has to bring it up first.
                If iIntegrationManager.GetStatus(network) = IMUserStatus.IMUserStatusOffline Then
                    ErrorInvalidCall()
                    Err.Raise(errLastError, , iLastError)
                    Exit Sub
                End If
                iIntegrationManager.SetStatus(network, NewStatus)
            End If
        End If
        If NewStatus = IMUserStatus.IMUserStatusOffline Then
            If Not iIntegrationManager Is Nothing Then iIntegrationManager.CleanUp()
            If Not Server Is Nothing And Not bUnconnected Then Server.PostLogout()
            iConnected = False
            iCLDone = False
            iStatus = 0
        End If
    End Sub

    ''' <summary>
    ''' A live session is closed and all state rebuilt by InitAll before the arguments are checked.
    ''' Even a rejected call therefore leaves the instance offline with empty collections.
    ''' </summary>
    Public Sub Connect(ByVal Username As String, ByVal Password As String, Optional ByVal ConnectedStatus As IMUserStatus = IMUserStatus.IMUserStatusOnline, Optional ByVal bHighPriority As Boolean = False)
        NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} Connect {1} {2} {3} {4}", cRef.ToString, Username, "********", ConnectedStatus.ToString, bHighPriority.ToString)
        If Not bAddressSeteado Then Throw New InvalidCallException("Invalid Server Address")
        If bEsperandoForgot Then Throw New InvalidCallException("You are trying to recover your password, you cannot connect now")
        Username = Username.ToLower
        Dim buffer(1000) As Byte
        If iConnected Then Disconnect()
        InitAll()
        If Username = "" Or Password = "" Or ConnectedStatus = IMUserStatus.IMUserStatusOffline Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
        Else
            iUsername = Username
            iPwd = Password
            iConnected = False
            ' InitKey must run before the packet is built, because it sets Serial2, which goes
            ' into the login packet.
            InitKey()
            bConnecting = True
            Dim p As New PacketUtil(buffer)
            ' The first byte of the login extra data selects the kind of login: 5 for high
            ' priority and 4 otherwise. RegisterAndConnect puts 1 and ForgotPassword puts 2 in the
            ' same position.
            If bHighPriority Then
                p.addByte(5)
            Else
                p.addByte(4)
            End If
            p.addString(Serial2)
            p.addString("1.00")
            ' The 1001-byte work buffer is cut down to what PacketUtil wrote, so no trailing zeros
            ' are sent.
            ReDim Preserve buffer(p.getCursor - 1)
            iStatus = CShort(ConnectedStatus)
            ' lId stays -1 until SetLid is called, and only then is a language sent.
            If lId <> -1 Then Server.SetLang(lId)
            Server.login(Username, Password, LoginServer, BackupLoginServer, 12890, lBuild, buffer)
        End If
    End Sub

    ''' <summary>
    ''' Bits in ExtraInfo, taken from the key: 4 lifts the two-second reconnect limit, 8 allows
    ''' InternalObject, and 16 marks MSP preconfiguration. A serverless key (bit 1, applied in Key)
    ''' is rejected here with InvalidCall, so Connect and ForgotPassword cannot run in serverless
    ''' mode.
    ''' </summary>
    Friend Sub InitKey()
        NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} Initializing key", cRef.ToString)
        If Len(Serial) <> 32 Then
            ErrorInvalidKey()
            Err.Raise(LastError, , LastErrorMsg)
        Else
            Dim realKey As String = GetRealKey(287, Serial, ExtraInfo)
            ' Serial2 is the derived key that goes into the login and password-recovery packets.
            ' Once SerialInicializado is true, it is no longer overwritten here.
            If Not SerialInicializado Then Serial2 = realKey
            If realKey = "" Then
                ErrorInvalidKey()
                Err.Raise(LastError, , LastErrorMsg)
            ElseIf bUnconnected Then
                ErrorInvalidCall()
                Err.Raise(LastError, , LastErrorMsg)
            Else
                bAllowFlood = (ExtraInfo And 4) <> 0
                bAllowInternalObject = (ExtraInfo And 8) <> 0
                bUsingMSP = (ExtraInfo And 16) <> 0
                If lastConn <> 0 Then
                    If Not bAllowFlood Then
                        ' Without bit 4, a second call less than 2000 ms after the previous
                        ' successful one raises ConnectingTooFast. Err.Raise leaves the method, so
                        ' the timestamp is only renewed after a call that passes.
                        If Environment.TickCount - lastConn < 2000 Then
                            ErrorConnecTooFast()
                            Err.Raise(LastError, , LastErrorMsg)
                        End If
                    End If
                End If
                lastConn = Environment.TickCount
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only ASCII letters A–Z and a–z and single numeric characters pass. An empty name passes, so
    ''' callers check length separately.
    ''' </summary>
    Private Function ValidarNombreUsuario(ByRef Nombre As String) As Boolean
        Dim c As String
        Dim i As Short
        Dim valido As Boolean = True
        For i = 1 To CShort(Len(Nombre))
            c = Mid(Nombre, i, 1)
            If Not IsNumeric(c) And Not (Asc(c) >= 65 And Asc(c) <= 90) And Not (Asc(c) >= 97 And Asc(c) <= 122) Then
                valido = False
            End If
        Next
        Return valido
    End Function

    Public Sub RegisterAndConnect(ByVal Username As String, ByVal Password As String, Optional ByVal ConnectedStatus As IMUserStatus = IMUserStatus.IMUserStatusOnline, Optional ByVal FirstName As String = "", Optional ByVal LastName As String = "", Optional ByVal Email As String = "", Optional ByVal RequireAuthorization As Boolean = False)
        If Not bAddressSeteado Then Throw New InvalidCallException("Invalid Server Address")
        ' Spaces are refused in both the name and the password. ValidarNombreUsuario further below
        ' limits the name to ASCII letters and digits.
        If InStr(Username, " ") <> 0 Or ConnectedStatus = IMUserStatus.IMUserStatusOffline Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
        ElseIf InStr(Password, " ") <> 0 Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
        ElseIf Len(Username) < 1 Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
        Else
            iUsername = Username
            iPwd = Password
            If Len(Serial) <> 32 Then
                ErrorInvalidKey()
                Err.Raise(LastError, , LastErrorMsg)
                Exit Sub
            End If
            Dim realKey As String = GetRealKey(287, Serial, ExtraInfo)
            If (ExtraInfo And 1) <> 0 Then bUnconnected = True
            If realKey = "" Then
                ErrorInvalidKey()
                Err.Raise(LastError, , LastErrorMsg)
            ElseIf bUnconnected Then
                ErrorInvalidCall()
                Err.Raise(LastError, , LastErrorMsg)
            ElseIf Not ValidarNombreUsuario(Username) Then
                ErrorInvalidCall()
                Err.Raise(LastError, , LastErrorMsg)
            ElseIf Len(Password) < 1 Then
                ErrorInvalidCall()
                Err.Raise(LastError, , LastErrorMsg)
            Else
                InitAll()
                If lastTime <> 0 Then
                    ' This two-second limit uses lastTime, which is separate from the lastConn
                    ' counter in InitKey. It applies only when LoginServer is this one address,
                    ' and bit 4 of ExtraInfo lifts it here as well.
                    If LoginServer = "203.0.113.10" Then
                        If Not bAllowFlood Then
                            If GetTickCount() - lastTime < 2000 Then
                                ErrorConnecTooFast()
                                Err.Raise(LastError, , LastErrorMsg)
                                Exit Sub
                            End If
                        End If
                    End If
                End If
                lastTime = GetTickCount()
                Dim buffer(2000) As Byte
                Dim p As New PacketUtil(buffer)
                p.addByte(1)
                ' Each text field is trimmed, has '|' replaced by '-', and is cut to a fixed
                ' length: 30, 30, 20 and 60 characters. Example: " ana|maria " becomes
                ' "ana-maria".
                p.addString(Left(Replace(Trim(FirstName), "|", "-"), 30))
                p.addString(Left(Replace(Trim(LastName), "|", "-"), 30))
                p.addString(Left(Replace(Trim(Username), "|", "-"), 20))
                ' These fields always carry the constant values written here, whatever the caller
                ' passes.
                p.addString("Masculino")
                p.addString(Left(Replace(Trim(Email), "|", "-"), 60))
                p.addDate(#1/1/2000#)
                p.addInt(CShort(IIf(RequireAuthorization, 1, 0)))
                p.addInt(215)
                p.addByte(0)
                p.addString(realKey)
                ReDim Preserve buffer(p.getCursor - 1)
                If lId <> -1 Then Server.SetLang(lId)
                Server.login(Username, Password, LoginServer, BackupLoginServer, 12890, lBuild, buffer)
                ' Unlike Connect, the requested status is recorded only after the login has been
                ' requested.
                iStatus = CShort(ConnectedStatus)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Throws when the session is neither connected nor connecting. Outside serverless mode it
    ''' first stores setting "N" = {1}, once per settings instance. disconnecting is true only while
    ''' SetStatus runs from here.
    ''' </summary>
    Public Sub Disconnect()
        NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} Disconnect", cRef.ToString)
        If iConnected Or bConnecting Then
            If Not bUnconnected Then
                If Not iSettings.Exists("N") Then
                    Dim flag(0) As Byte
                    flag(0) = 1
                    iSettings.AddInternal("N", flag)
                End If
            End If
            bConnecting = False
            disconnecting = True
            iIntegrationManager.CleanUp()
            SetStatus(IMUserStatus.IMUserStatusOffline, IMNetworkType.IMNetworkTypePrivate)
            disconnecting = False
        Else
            Throw New InvalidOperationException("You are already disconnected")
        End If
    End Sub

    Public Sub SearchContacts(ByVal SearchString As String)
        NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} SearchContacts", cRef.ToString)
        If Not iConnected Then
            ErrorNotConnected()
            Err.Raise(errLastError, , iLastError)
        Else
            Dim BufOut(1000) As Byte
            Dim p As New PacketUtil(BufOut)
            SearchString = Trim(SearchString)
            ' VB compares Nothing as "" here, so an empty or blank search sends nothing. Anything
            ' beyond 500 characters is dropped.
            If SearchString <> Nothing Then
                If Len(SearchString) > 500 Then SearchString = Left(SearchString, 500)
                p.addString(SearchString)
                ReDim Preserve BufOut(p.getCursor - 1)
                iSearchResult = New IMContacts
                iSearchResult.Parent = Me
                CmdSend(1210, BufOut)
            End If
        End If
    End Sub

    Public Sub SearchContactsAdvanced(Optional ByVal Username As String = "", Optional ByVal FirstName As String = "", Optional ByVal LastName As String = "", Optional ByVal Email As String = "", Optional ByVal OnlineOnly As Boolean = False)
        If Not iConnected Then
            ErrorNotConnected()
            Err.Raise(errLastError, , iLastError)
        Else
            Dim BufOut(1000) As Byte
            Dim p As New PacketUtil(BufOut)
            If Username Is Nothing Then Username = ""
            If FirstName Is Nothing Then FirstName = ""
            If LastName Is Nothing Then LastName = ""
            If Email Is Nothing Then Email = ""
            p.addString(Username)
            p.addString("")
            p.addString(FirstName)
            p.addString(LastName)
            p.addString(Email)
            p.addString("")
            p.addInt(0)
            p.addByte(0)
            p.addByte(200)
            p.addByte(CByte(IIf(OnlineOnly, 1, 0)))
            ReDim Preserve BufOut(p.getCursor - 1)
            ' The result collection is replaced before the request goes out, so the results of an
            ' earlier search are gone even if this one fails.
            iSearchResult = New IMContacts
            iSearchResult.Parent = Me
            CmdSend(1200, BufOut)
        End If
    End Sub

    Public Function AllFileTransfers(ByVal id As String) As IMFileTransfer
        If Not iConnected Then
            ErrorNotConnected()
            Err.Raise(errLastError, , iLastError)
            Return Nothing
        End If
        Return iAllFileTransfers(id)
    End Function

    Friend Sub RaiseError(ByVal ErrorText As String)
        iLastError = ErrorText
        Err.Raise(-2147220991, "NorviTro", ErrorText)
    End Sub

    ''' <summary>
    ''' Exceptions from the host's handler are logged and not passed on, so they cannot abort the
    ''' processing that raised the event. The other Raise wrappers follow the same rule.
    ''' </summary>
    Friend Sub RaiseContactReceivedToHisContacts(ByRef imc As IMContact)
        Try
            RaiseEvent ContactReceivedToHisContacts(imc)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseContactRemovedFromMyContacts(ByRef imc As IMContact)
        Try
            RaiseEvent ContactRemovedFromMyContacts(imc)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseFileTransferCompleted(ByRef imc As IMContact, ByRef FileTransfer As IMFileTransfer)
        Try
            RaiseEvent FileTransferCompleted(imc, FileTransfer)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseFileTransferError(ByRef imc As IMContact, ByRef FileTransfer As IMFileTransfer)
        Try
            RaiseEvent FileTransferCanceled(imc, FileTransfer)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' With Store set, the message goes as 1041 (or 1061 in SendMsgVariant2) instead of 1040 (or
    ''' 1060). SendMsg and SendMsgVariant address the receiver by id, and SendMsgVariant2 by
    ''' username. Header and payload must fit the buffer: 11001 bytes, or 30101 in SendMsg, which
    ''' carries the longest text message with its UTF-16 copy.
    ''' </summary>
    Friend Sub SendMsg(ByRef id As Integer, ByRef PlugName As String, ByRef CmdNum As Short, ByRef Data() As Byte, Optional ByRef Store As Boolean = False)
        Dim BufOut(30100) As Byte
        Dim p As New PacketUtil(BufOut)
        p.addLong(id)
        p.addString(PlugName)
        p.addInt(CmdNum)
        p.addBA(Data)
        ReDim Preserve BufOut(p.getCursor - 1)
        CmdSend(CShort(IIf(Store, 1041, 1040)), BufOut)
    End Sub

    Friend Sub SendMsgVariant(ByVal id As Integer, ByVal PlugName As String, ByVal CmdNum As Short, Optional ByVal Data As Object = Nothing, Optional ByVal Store As Boolean = False)
        Dim BufOut(11000) As Byte
        Dim p As New PacketUtil(BufOut)
        p.addLong(id)
        p.addString(PlugName)
        p.addInt(CmdNum)
        p.addVariant(Data)
        ReDim Preserve BufOut(p.getCursor - 1)
        CmdSend(CShort(IIf(Store, 1041, 1040)), BufOut)
    End Sub

    Friend Sub SendMsgVariant2(ByVal Username As String, ByVal PlugName As String, ByVal CmdNum As Short, Optional ByVal Data As Object = Nothing, Optional ByVal Store As Boolean = False)
        Dim BufOut(11000) As Byte
        Dim p As New PacketUtil(BufOut)
        p.addString(Username)
        p.addString(PlugName)
        p.addInt(CmdNum)
        p.addVariant(Data)
        ReDim Preserve BufOut(p.getCursor - 1)
        CmdSend(CShort(IIf(Store, 1061, 1060)), BufOut)
    End Sub

    ''' <summary>
    ''' Every outgoing frame is the session id (TEID, 4 bytes), then the command number (2 bytes),
    ''' then the parameters. buffer(5 + nLen) holds 6 + nLen bytes, so 10 bytes of parameters give a
    ''' 16-byte frame. The result is always False, so it cannot tell a caller whether the send
    ''' worked.
    ''' </summary>
    Friend Function CmdSend(ByRef CmdNum As Short, ByRef Params() As Byte, Optional ByRef Size As Integer = -1) As Boolean
        Dim nLen As Integer = UBound(Params) + 1
        If Size >= 0 And nLen > Size Then nLen = Size
        Dim buffer(5 + nLen) As Byte
        Dim p As New PacketUtil(buffer)
        p.addLong(TEID)
        p.addInt(CmdNum)
        If nLen > 0 Then p.addBA(Params)
        Server.sendPacket(buffer)
        Return False
    End Function

    ''' <summary>
    ''' Layout: the status, a zero Short and the first local IP, then one byte-array block. The
    ''' block holds the status text length in characters, the text when it is not empty, the string
    ''' "00000000" and the picture type (0 none, 1 photo, 2 webcam). Any other DisplayPictureType
    ''' adds no picture field.
    ''' </summary>
    Friend Sub pSetStatus(ByVal NewStatus As Short, Optional ByVal statusMes As String = "")
        If statusMes Is Nothing Then statusMes = ""
        Dim BufOut(500) As Byte
        Dim p As New PacketUtil(BufOut)
        p.addInt(NewStatus)
        p.addInt(0)
        p.addLong(AuxUtils.LocalIP(0))
        Dim extra(400) As Byte
        Dim p2 As New PacketUtil(extra)
        p2.addLong(statusMes.Length)
        If statusMes <> "" Then p2.addString(statusMes)
        p2.addString("00000000")
        Select Case iConnectedUser.DisplayPictureType
            Case DisplayPictureType.None
                p2.addInt(0)
            Case DisplayPictureType.Photo
                p2.addInt(1)
            Case DisplayPictureType.Webcam
                p2.addInt(2)
        End Select
        ReDim Preserve extra(p2.getCursor - 1)
        p.addBA(extra)
        ReDim Preserve BufOut(p.getCursor - 1)
        CmdSend(1021, BufOut)
    End Sub

    Private Sub RequestContactList()
        Dim BufOut(3) As Byte
        Dim p As New PacketUtil(BufOut)
        p.addLong(0)
        CmdSend(1020, BufOut)
    End Sub

    Friend Sub SetNetDLLPath(ByVal szPath As String)
        Server.setNetPath(szPath)
    End Sub

    ''' <summary>
    ''' The internal object is detached first. Disconnect then runs while Server still exists,
    ''' because SetStatus posts the logout through it.
    ''' </summary>
    Friend Sub CleanUp()
        If Not intObject Is Nothing Then
            intObject.SetParent(Nothing)
        End If
        intObject = Nothing
        If isConnected Then Disconnect()
        Server = Nothing
        bUnconnected = False
        If Not iIntegrationManager Is Nothing Then iIntegrationManager.CleanUp()
        iIntegrationManager = Nothing
    End Sub

    ''' <summary>
    ''' A public parameterless constructor lets COM create the object; it uses a cRef of 0.
    ''' </summary>
    Public Sub New()
        Me.New(0)
    End Sub

    Public Sub New(ByVal cRef As Integer)
        Me.cRef = cRef
        mensajesPendientes = New Dictionary(Of Integer, List(Of String))
        dataPendientes = New Dictionary(Of Integer, List(Of Object()))
        SerialInicializado = False
        bAutManager = False
        lBuild = AppVersion
        bUsingMSP = False
        BackupTCPGateway = "tcp2.chatserver.example"
        BackupLoginServer = "login.chatserver.example"
        ' The CRC32 table must be ready before ProcessSmsCmd derives contact ids from phone
        ' numbers.
        CRC32.InitCrc32(-306674912, -1)
        errLastError = IMErrorCode.IMErrorCode_OK
        iLastError = "OK"
        iConnected = False
        ' -1 means that no language has been chosen, so Connect and RegisterAndConnect send none.
        lId = -1

        ' Every public network allows full access until setFuncSettings applies the server's bits.
        Me.AOLnetwPolicy = PublicNetworkAccountPolicy.FullAccess
        Me.JABnetwPolicy = PublicNetworkAccountPolicy.FullAccess
        Me.MSNnetwPolicy = PublicNetworkAccountPolicy.FullAccess
        Me.YHOnetwPolicy = PublicNetworkAccountPolicy.FullAccess
        Me.SMSnetwPolicy = PublicNetworkAccountPolicy.FullAccess

        Me.gruposContactosAgregados = New Dictionary(Of String, String)

        Me.PendientesAutorizacion = New List(Of String)
        iConnectedPolicy = New IMUserPolicy(Me)
    End Sub

#Region "Integration Manager Events"
    Private Sub iIntegrationManager_Connected(ByRef NetworkType As IMNetworkType) Handles iIntegrationManager.Connected
        Me.RaiseConnectedToNetwork(NetworkType)
    End Sub

    Private Sub iIntegrationManager_ConnectionFailed(ByRef NetworkType As IMNetworkType, ByRef Reason As IMErrorCode, ByRef Description As String) Handles iIntegrationManager.ConnectionFailed
        Try
            RaisePublicNetworkConnectionFailed(NetworkType, Reason, Description)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A received message ends the contact's typing state without raising IsTypingReceived.
    ''' </summary>
    Friend Sub MsgReceived(ByVal imc As _IMContactInterface, ByRef msg As String)
        imc.SetTyping(False)
        RaiseMessageReceived(imc.GetIMC, msg, False, Now)
    End Sub
#End Region

    ''' <summary>
    ''' Packet(0) is the result code, and refusal texts start at offset 1. While a password recovery
    ''' is pending, code 10 reports success of the recovery. Otherwise 10, 11, 40, 41 and 255 refuse
    ''' with the server's text, and 50 asks for a deferred retry, with the Short at offset 1 passed
    ''' as the description. Any other code is reported as Other. iStatus is reset before each event,
    ''' so the status reads offline inside the handler.
    ''' </summary>
    Private Sub Server_LoginCmd(ByVal Packet() As Byte) Handles Server.evLoginCmd
        Try
            Dim p As New PacketUtil(Packet)
            Dim cmd As Byte = Packet(0)
            If cmd = 10 Then
                If bEsperandoForgot Then
                    bEsperandoForgot = False
                    Try
                        RaiseEvent ForgotPasswordOk()
                    Catch ex As Exception
                        NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                    End Try
                Else
                    Try
                        iStatus = 0
                        RaiseEvent ConnectionFailed(NorviTro.IMErrorCode.IMErrorCode_ServerRefused, p.getString(1))
                    Catch ex As Exception
                        NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                    End Try
                End If
            ElseIf cmd = 11 OrElse cmd = 40 OrElse cmd = 41 Then
                Try
                    iStatus = 0
                    RaiseEvent ConnectionFailed(NorviTro.IMErrorCode.IMErrorCode_ServerRefused, p.getString(1))
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            ElseIf cmd = 255 Then
                Try
                    iStatus = 0
                    RaiseEvent ConnectionFailed(NorviTro.IMErrorCode.IMErrorCode_ServerRefused, p.getString(1))
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            ElseIf cmd = 50 Then
                Try
                    iStatus = 0
                    RaiseEvent ConnectionFailed(NorviTro.IMErrorCode.IMErrorCode_DeferredRetry, CStr(p.getInt(1)))
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            Else 'Motivo desconocido
                Try
                    iStatus = 0
                    RaiseEvent ConnectionFailed(NorviTro.IMErrorCode.IMErrorCode_Other, "No information available.")
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            End If
        Catch ex As Exception
            'Generalmente en este punto hay una excepcion por no enviar el evento o no procesar los argumentos
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' While a recovery is pending, the failure goes to ForgotPasswordFailed. Otherwise it is
    ''' reported as NetworkError with an empty description.
    ''' </summary>
    Private Sub Server_LoginFailed() Handles Server.evLoginFailed
        Try
            If bEsperandoForgot Then
                Try
                    RaiseEvent ForgotPasswordFailed()
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            Else
                Try
                    RaiseEvent ConnectionFailed(NorviTro.IMErrorCode.IMErrorCode_NetworkError, "")
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            End If
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub

    Private Sub Server_LoginOK(ByVal UserID As Integer, ByVal LocalIP As Integer, ByVal WebServer As String) Handles Server.evLoginOk
        Try
            TEID = UserID
            LocIP = LocalIP
            WebSer = Replace(WebServer, "http://", "")
            SetWebRes(AuxUtils.ResolveIP(WebSer))
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub

    Private Sub Server_LostConnection() Handles Server.evLostConnection
        Try
            Try
                RaiseEvent ConnectionLost(
                    NorviTro.IMErrorCode.IMErrorCode_Other)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
            End Try
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub

    Private Sub ProcessSmsCmd(ByRef cmd As Int16, ByRef Params() As Byte)
        Dim p As New PacketUtil(Params)
        Select Case cmd
            Case 2304 'SMS
                Dim phone As String = p.getString
                Dim fecha As Int32 = p.getLong
                Dim body As String = p.getString
                ' The id is the CRC32 of the phone number, so messages from one number always land
                ' on the same contact. An unknown number becomes an SMS contact with "phone|phone"
                ' parameters before the message is logged and raised.
                Dim id As Int32 = CRC32.AddCrc32(phone, -1)
                Dim smsContact As IMSMSContact = cAllContacts(id, IMNetworkType.IMNetworkTypeSMS)
                If smsContact Is Nothing Then
                    smsContact = New IMSMSContact
                    smsContact.iParent = Me
                    smsContact.InitContact(phone + "|" + phone)
                    AllContacts.Add(smsContact, IMNetworkType.IMNetworkTypeSMS)
                End If
                SaveToLog(153, smsContact.id, smsContact.Username, "Message Received", body, 0)
                RaiseMessageReceived(smsContact.GetIMC, body, False, Now)
        End Select
    End Sub

    Private Sub ProcessFedCommands(ByVal command As Short, ByVal bArr() As Byte)
        Dim P As New PacketUtil(bArr)
        Select Case command
            Case 2700 'Searching
                Dim username As String = P.getString
                Dim res As Int16 = P.getInt
                Dim descrip As String = P.getString

                ' Result 1 means the federated user does not exist. Other results raise nothing.
                If res = 1 Then
                    RaiseEvent AddContactFailed(username, IMErrorCode.IMErrorCode_UserDoesNotExist, username + " does not exist in the network", IMNetworkType.IMNetworkTypeFederate)
                End If
            Case 2702
                Dim origin As String = P.getString
                Dim size As Int16 = P.getInt
                Dim route() As Byte = P.getBA
            Case 2703 'Msg ACK
                Dim origin As String = P.getString
                Dim msgid As Int32 = P.getLong
                Dim nParts As Int16 = P.getInt
                RaiseEvent MessageAckReceived(AllContacts.Item(origin, IMNetworkType.IMNetworkTypeFederate))
            Case 2704 'Msg
                Dim origin As String = P.getString
                Dim msg As String = P.getString
                ' Passing Nothing gives SentDate the default DateTime value.
                RaiseEvent MessageReceived(AllContacts.Item(origin, IMNetworkType.IMNetworkTypeFederate), msg, False, Nothing)
        End Select
    End Sub
    Friend Sub CreateUserProfile()
        iConnectedUser = New IMUserProfile
        iConnectedUser.Parent = Me
    End Sub
    Private Sub addPendingContact(ByVal id As Integer, ByVal unam As String, ByVal Param As String)
        Dim imc As IMITContact
        If iAllContacts.FindItem(id, IMNetworkType.IMNetworkTypePrivate) Is Nothing Then
            imc = Nothing
        Else
            imc = iAllContacts.FindItem(id, IMNetworkType.IMNetworkTypePrivate).GetIMCI
        End If
        If imc Is Nothing Then
            imc = New IMITContact(True)
            imc.Parent = Me
            imc.DoInitContact(id, Param)
            iAllContacts.Add(imc, IMNetworkType.IMNetworkTypePrivate)

        End If
        ' A name found in SearchUsers is the answer to our own AddContact: the entry is consumed,
        ' and an id of 0 means the server does not know the user. Any other user info belongs to a
        ' contact we had no data for, and the packets parked for it are replayed, stored ones
        ' first.
        If SearchUsers.ContainsKey(unam) Then
            imc.iStatus = IMContactStatus.IMContactStatusOffline
            Dim ng As String
            ng = SearchUsers(unam)
            SearchUsers.Remove(unam)

            If id = 0 Then
                RaiseAddFailed(unam, IMErrorCode.IMErrorCode_UserDoesNotExist, unam + " does not exist in the current network", IMNetworkType.IMNetworkTypePrivate)
            Else
                imc.IMContactInterface_AddToGroup(ng)
            End If
        Else
            Dim unknown As IMUnknownContact = Nothing
            iUnContacts.TryGetValue(id, unknown)
            Dim parkedPacket As Object = Nothing
            If Not unknown Is Nothing Then
                For Each parkedPacket In unknown.PendingStore
                    Server_PacketReceived(parkedPacket)
                Next
                For Each parkedPacket In unknown.Pending
                    Server_PacketReceived(parkedPacket)
                Next
            End If
        End If
    End Sub
    Friend Sub continueUserInfoReceived(ByVal id As Integer, ByVal unam As String, ByVal Param As String)
        ' Lowercased to match the keys that AddContact puts into SearchUsers.
        unam = unam.ToLower
        Dim imc As IMITContact
        If iAllContacts.FindItem(id, IMNetworkType.IMNetworkTypePrivate) Is Nothing Then
            imc = Nothing
        Else
            imc = iAllContacts.FindItem(id, IMNetworkType.IMNetworkTypePrivate).GetIMCI
        End If
        If imc Is Nothing Then
            imc = New IMITContact(False)
            imc.Parent = Me
            imc.DoInitContact(id, Param)
            iAllContacts.Add(imc, IMNetworkType.IMNetworkTypePrivate)
        End If

        If SearchUsers.ContainsKey(unam) Then
            imc.iStatus = IMContactStatus.IMContactStatusOffline
            Dim ng As String
            ng = SearchUsers(unam)
            SearchUsers.Remove(unam)

            If id = 0 Then
                RaiseAddFailed(unam, IMErrorCode.IMErrorCode_UserDoesNotExist, unam + " does not exist", IMNetworkType.IMNetworkTypePrivate)
            Else
                imc.IMContactInterface_AddToGroup(ng)
            End If
        Else
            Dim unknown As IMUnknownContact = iUnContacts(id)

            ' Messages and data that arrived for this id before its user info are delivered now,
            ' in arrival order, and then discarded. Data entries are {name, value}. Data is
            ' flagged as sent offline, and messages are not.
            If mensajesPendientes.ContainsKey(id) Then
                Dim mensajes As List(Of String) = mensajesPendientes(id)
                Dim mesage As String
                For Each mesage In mensajes
                    RaiseEvent MessageReceived(iAllContacts.Item(id, IMNetworkType.IMNetworkTypePrivate), mesage, False, Nothing)
                Next
                mensajesPendientes.Remove(id)
            End If

            If dataPendientes.ContainsKey(id) Then
                Dim datas As List(Of Object()) = dataPendientes(id)
                Dim data As Object()
                For Each data In datas
                    RaiseEvent DataReceived(imc.GetIMC, data(0).ToString, data(1), True, Nothing)
                Next
                dataPendientes.Remove(id)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Group keys are lowercase, so "Work" and "work" are one group, shown with whichever spelling
    ''' created it. A Nothing name files the contact under group "0".
    ''' </summary>
    Friend Sub AddContactToGroupLocal(ByRef pContact As IMContact, ByRef szGroupName As String)
        If szGroupName Is Nothing Then
            szGroupName = "0"
        End If
        If Not iAllGroupsByName.ContainsKey(LCase(szGroupName)) Then
            Dim g As New IMGroup
            g.Parent = Me
            g.SetGroupName(szGroupName)
            iAllGroupsByName.Add(LCase(szGroupName), g)
        End If
        iAllGroupsByName.Item(LCase(szGroupName)).AddContact(pContact)
    End Sub

    Friend Function IntegrationManager() As IMIntegrationManager
        Return iIntegrationManager
    End Function

    Friend Function IsUserInGroup(ByRef netType As IMNetworkType, ByRef UserID As Integer, ByRef GroupName As String) As Boolean
        If iAllGroupsByName.ContainsKey(LCase(GroupName)) Then
            Return iAllGroupsByName.Item(LCase(GroupName)).HasUser(UserID, netType)
        End If
        Return False
    End Function

    Friend Sub RemoveContactFromGroupLocal(ByRef pContact As IMContact, ByRef GroupName As String)
        If iAllGroupsByName.ContainsKey(LCase(GroupName)) Then
            iAllGroupsByName.Item(LCase(GroupName)).RemoveContact(pContact)
        End If
    End Sub

    Friend Function UserGroupsLocal(ByRef contact As IMContact) As IMGroups
        Dim ng As IMGroup
        Dim groupList As New List(Of IMGroup)
        Dim ing As IMGroups = New IMGroups
        For Each ng In iAllGroups.Values
            If ng.HasUser(contact.id, contact.NetworkType) Then
                groupList.Add(ng)
            End If
        Next
        ing.SetCollection(groupList)
        Return ing
    End Function

    Friend Sub AddObject(ByRef parentId As Int32, ByRef objType As Int16, ByRef ObjID As Int32, ByRef Params As String)
        If Not iConnected Then
            ErrorNotConnected()
            Err.Raise(errLastError, , iLastError)
            Exit Sub

        End If
        Dim BufOut(2000) As Byte
        Dim p As New PacketUtil(BufOut)

        ' A parentId of 0 sends nothing and reports nothing.
        If parentId = 0 Then
            Exit Sub
        End If
        p.addLong(parentId)
        p.addInt(objType)
        p.addLong(ObjID)
        p.addString(Params)
        ReDim Preserve BufOut(p.getCursor - 1)
        CmdSend(CCMD_OBJADD, BufOut)
    End Sub
    Friend Sub RemoveFolderInternal(ByRef FolderName As String)
        iAllGroupsByName.Remove(FolderName)
    End Sub

    ''' <summary>
    ''' The personas root itself is never removed, either on the server or from the local maps. 103
    ''' is the object type this class uses for groups.
    ''' </summary>
    Friend Sub RemoveFolder(ByVal FolderName As String)
        Dim grp As IMGroup = Nothing
        If iAllGroupsByName.ContainsKey(LCase(FolderName)) Then
            grp = iAllGroupsByName.Item(LCase(FolderName))
        End If
        If Not grp Is Nothing Then
            If Not grp.id = iPersonasRoot Then
                RemoveObject(iPersonasRoot, 103, grp.id)
                iAllGroupsByName.Remove(LCase(FolderName))
                iAllGroups.Remove(grp.id)
            End If
        End If
        Dim FR As New FolderRemover(Me)
        FR.group = grp
        FR.RemoveGroup(grp, iIntegrationManager)
        FR = Nothing
        grp = Nothing
    End Sub

    Friend Sub RenameObject(ByRef objType As Int16, ByRef ObjID As Int32, ByRef NewName As String)

        Dim BufOut(100) As Byte
        Dim p As New PacketUtil(BufOut)
        p.addInt(objType)
        p.addLong(ObjID)
        p.addString(NewName)
        ReDim Preserve BufOut(p.getCursor - 1)
        CmdSend(CCMD_OBJRENAME, BufOut)
    End Sub

    Friend Sub RemoveObject(ByRef parentId As Int32, ByRef objType As Int16, ByRef ObjID As Int32)
        Dim BufOut(100) As Byte
        ' A parentId of 0 sends nothing and reports nothing.
        If parentId = 0 Then
            Exit Sub
        End If
        Dim p As New PacketUtil(BufOut)
        p.addLong(parentId)
        p.addInt(objType)
        p.addLong(ObjID)
        ReDim Preserve BufOut(p.getCursor - 1)
        CmdSend(CCMD_OBJREMOVE, BufOut)
    End Sub

    ''' <summary>
    ''' Names are compared case-insensitively, and an existing group is returned unchanged. When
    ''' connected, the server is asked to create the group under the root with id 0, and iAllGroups
    ''' is not filled here. In serverless mode the group gets a tick-count id and goes into
    ''' iAllGroups at once.
    ''' </summary>
    Public Function AddGroup(ByVal GroupName As String) As IMGroup
        Dim grp As IMGroup = Nothing
        If Not bUnconnected Then
            If Not iConnected Then
                ErrorNotConnected()
                Err.Raise(errLastError, , iLastError)
                Exit Function
            End If
        End If
        If iAllGroupsByName.ContainsKey(LCase(GroupName)) Then
            grp = iAllGroupsByName.Item(LCase(GroupName))
            Return grp
        End If

        grp = New IMGroup
        grp.Parent = Me
        grp.SetGroupName(GroupName)
        If bUnconnected Then
            grp.SetID(GetTickCount)
        End If
        iAllGroupsByName.Add(LCase(GroupName), grp)
        If Not bUnconnected Then
            AddObject(iPersonasRoot, 103, 0, GroupName)
        Else
            iAllGroups.Add(GetUniqueId(grp.GroupName, -1), grp)
        End If
        iIntegrationManager.CreateGroup(GroupName)
        Return grp
    End Function

    ''' <summary>
    ''' An existing contact object is reused; otherwise one is built for the network. MSN and Jabber
    ''' names without '@' get a default domain appended, and the changed name returns to the caller
    ''' through ByRef. Returns Nothing when the contact is already in the target group or when MSN
    ''' validation fails.
    ''' </summary>
    Friend Function PublicNetworkAddContact(ByRef contactType As IMNetworkType, ByRef Username As String, Optional ByRef szGroupName As String = "") As IMContact
        Dim ret As IMContact = Nothing
        If Not bUnconnected Then
            If Not iConnected Then
                ErrorNotConnected()
                Err.Raise(errLastError, , iLastError)
                Exit Function
            End If
        End If
        Dim imci As _IMContactInterface = Nothing
        Select Case contactType
            Case IMNetworkType.IMNetworkTypeAOLICQ
                Dim imac As IMAOLContact
                If AllContacts.Exists(Username, IMNetworkType.IMNetworkTypeAOLICQ) Then
                    imac = AllContacts.GetContact(Username, IMNetworkType.IMNetworkTypeAOLICQ).GetIMCI
                Else
                    imac = New IMAOLContact
                    imac.SetParent(iIntegrationManager)
                    imac.SetUsername(Username)
                End If
                imci = imac


            Case IMNetworkType.IMNetworkTypeMSN
                Dim mc As IMMSNContact
                If AllContacts.Exists(Username, IMNetworkType.IMNetworkTypeMSN) Then
                    mc = AllContacts.GetContact(Username, IMNetworkType.IMNetworkTypeMSN).GetIMCI
                Else
                    mc = New IMMSNContact
                    mc.SetParent(iIntegrationManager)
                    If Not Username.Contains("@") Then
                        Username = Username & "@hotmail.com"
                    End If
                    mc.SetUsername(Username)
                End If
                imci = mc

            Case IMNetworkType.IMNetworkTypeJabber 'Jabber
                Dim imjc As IMJabberContact
                If AllContacts.Exists(Username, IMNetworkType.IMNetworkTypeJabber) Then
                    imjc = AllContacts.GetContact(Username, IMNetworkType.IMNetworkTypeJabber).GetIMCI
                Else
                    imjc = New IMJabberContact
                    imjc.SetParent(iIntegrationManager)
                    If Not Username.Contains("@") Then
                        Username = Username & "@gmail.com"
                    End If
                    imjc.SetUsername(Username)
                End If
                imci = imjc

            Case IMNetworkType.IMNetworkTypeYHO
                Dim yc As IMYHOContact
                If AllContacts.Exists(Username, IMNetworkType.IMNetworkTypeYHO) Then
                    yc = AllContacts.GetContact(Username, IMNetworkType.IMNetworkTypeYHO).GetIMCI
                Else
                    yc = New IMYHOContact
                    yc.SetParent(iIntegrationManager)
                    yc.SetUsername(Username)
                End If
                imci = yc

        End Select
        If contactType = IMNetworkType.IMNetworkTypeMSN Then

            ' Only MSN names are validated here.
            Dim validUser As Boolean = esFormatoValido(Username) 'Chequear si es un formato valido


            If validUser Then 'es un formato valido se pasa al procedimneto

                'Verifica si el contacto ya se encuentra
                If Not IsUserInGroup(imci.NetworkType, imci.id, szGroupName) Then
                    AllContacts.Add(imci, imci.NetworkType)
                    MyContacts.Add(imci, imci.NetworkType)
                    iIntegrationManager.AddContactToGroup(imci.GetIMC, szGroupName)
                    GetRenamed(imci)
                    ret = imci.GetIMC
                End If
            Else 'No es un formato valido
                RaiseEvent AddContactFailed(Username, IMErrorCode.IMErrorCode_NotValidUsername, Username + " is not a valid username", IMNetworkType.IMNetworkTypeMSN)

            End If

        Else
            'Verifica si el contacto ya se encuentra
            If Not IsUserInGroup(imci.NetworkType, imci.id, szGroupName) Then
                AllContacts.Add(imci, imci.NetworkType)
                MyContacts.Add(imci, imci.NetworkType)
                iIntegrationManager.AddContactToGroup(imci.GetIMC, szGroupName)

                GetRenamed(imci)
                ret = imci.GetIMC
            End If
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Funcion que valida si el formato de un contacto de MSN es valido, como usuario@dominio.com
    ''' </summary>
    Private Function esFormatoValido(szUsername As String) As Boolean
        Dim EmailRegex As String = "[-+\w]+([-+.'][-+\w]+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"

        Return System.Text.RegularExpressions.Regex.Match(szUsername, EmailRegex).Success

    End Function

    Friend Function GetGroup(ByVal szGroupName As String) As IMGroup
        GetGroup = Nothing
        If Not szGroupName Is Nothing Then
            If iAllGroupsByName.ContainsKey(LCase(szGroupName)) Then
                GetGroup = iAllGroupsByName.Item(LCase(szGroupName))
            End If
        End If
    End Function

    Friend Sub RaiseConnected()
        ' The first Long of the FUNC setting carries the feature bits sent by the server. Login
        ' completes only when bit 32 is set there or bit 2 is set in the key's ExtraInfo.
        ' Otherwise the host gets ConnectionFailed with ServerRefused and the session is torn
        ' down. Example: a FUNC value of 33 contains 32, so Connected is raised.
        Dim funcSetting As IMSetting = iSettings.Item("FUNC")
        Dim p As New PacketUtil(CType(funcSetting.Value, Byte()))
        Dim funcValue As Integer = p.getLong
        ' iConnected is set before the FUNC check because the refusal branch calls Disconnect.
        ' Disconnect throws InvalidOperationException unless the session counts as connected or
        ' connecting.
        iConnected = True
        If ((funcValue And 32) <> 0) Or ((ExtraInfo And 2) <> 0) Then
            Try
                bConnecting = False
                iMyDisplayPicVersion = 1
                RaiseEvent Connected()
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
            End Try
        Else
            Try
                RaiseEvent ConnectionFailed(
                    NorviTro.IMErrorCode.IMErrorCode_ServerRefused, "")
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
            End Try
            Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Raises Connected without the FUNC and ExtraInfo check made in RaiseConnected.
    ''' </summary>
    Friend Sub ForcedRaiseConnected()
        Try
            bConnecting = False
            iMyDisplayPicVersion = 1
            RaiseEvent Connected()
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Not available in serverless mode or while online. It sends a login with an empty password
    ''' and kind byte 2. bEsperandoForgot routes the server's answer to ForgotPasswordOk or
    ''' ForgotPasswordFailed, and it makes Connect throw while it is set.
    ''' </summary>
    Public Sub ForgotPassword(ByVal Username As String)
        If bUnconnected Or iConnected Then
            If bUnconnected Then
                Throw New InvalidCallException("You cannot change private password in Serverless Mode")
            Else
                Throw New InvalidCallException("You cannot change your password when you are online")
            End If
        End If
        If Username <> "" Then
            Dim buffer(1000) As Byte
            Dim p As New PacketUtil(buffer)
            InitKey()
            p.addByte(2)
            p.addString(Serial2)
            ReDim Preserve buffer(p.getCursor - 1)
            If Server Is Nothing Then
                InitAll()
            End If
            bEsperandoForgot = True
            Server.login(Username, "", LoginServer, BackupLoginServer, 12890, lBuild, buffer)
        Else
            Throw New InvalidOperationException("Invalid Username")
        End If
    End Sub

    Friend Sub RaiseConnectedToNetwork(ByRef network As IMNetworkType)
        Try
            RaiseEvent PublicNetworkConnected(network)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseDisconnectedFromNetwork(ByRef network As IMNetworkType, ByVal reason As IMErrorCode)
        Try
            RaiseEvent PublicNetworkLostConnection(network, reason)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseMessageReceived(ByVal contact As IMContact, ByVal Message As String, ByVal SentOffline As Boolean, ByVal SentDate As DateTime)
        Try
            RaiseEvent MessageReceived(contact, Message, SentOffline, SentDate)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseContactReceivedToMyContacts(ByVal contact As IMContact)
        Try
            RaiseEvent ContactReceivedToMyContacts(contact)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseContactReceivedToGroup(ByVal contact As IMContact, ByRef szGroupName As String)
        Try
            RaiseEvent ContactReceivedToGroup(contact, szGroupName)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The SMS list counts as complete together with the private list.
    ''' </summary>
    Friend Sub RaiseContactListCompleted()
        Try
            IntListCompleted = True
            SmsListCompleted = True
            loguearCLCompleted(IMNetworkType.IMNetworkTypePrivate)
            RaiseEvent ContactListCompleted()
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Private Sub loguearCLCompleted(network As IMNetworkType)
        Dim cantidad As Integer = 0
        Dim c As IMContact
        For Each c In Me.iAllContacts
            If c.NetworkType = network Then
                cantidad = cantidad + 1
            End If
        Next

        Select Case network
            Case IMNetworkType.IMNetworkTypePrivate
                NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} NumberOfContacts Private Network account: {1} {2}", cRef.ToString(), Me.iUsername, cantidad.ToString())
            Case IMNetworkType.IMNetworkTypeAOLICQ
                NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} NumberOfContacts AOL/ICQ Network account: {1} {2}", cRef.ToString(), Me.iIntegrationManager.m_szAOLUserName, cantidad.ToString())
            Case IMNetworkType.IMNetworkTypeJabber
                NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} NumberOfContacts Jabber Network account: {1} {2}", cRef.ToString(), Me.iIntegrationManager.m_szJABUserName, cantidad.ToString())
            Case IMNetworkType.IMNetworkTypeMSN
                NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} NumberOfContacts MSN Network account: {1} {2}", cRef.ToString(), Me.iIntegrationManager.m_szMSNUserName, cantidad.ToString())
            Case IMNetworkType.IMNetworkTypeYHO
                NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} NumberOfContacts Yahoo! Network account: {1} {2}", cRef.ToString(), Me.iIntegrationManager.m_szYHOUserName, cantidad.ToString())
        End Select

    End Sub

    Friend Sub RaiseGroupReceived(ByVal szGroupName As String)
        Try
            RaiseEvent GroupReceived(szGroupName)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseStatusChanged(ByRef contact As IMContact)
        Try
            RaiseEvent StatusChanged(contact)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disabled blocks the call; All skips the per-network policy check. In serverless mode the
    ''' root group "" is created on first use. For All, the networks are tried with bThrow False, so
    ''' one that is not enabled is skipped silently, and the result is True if any of them started.
    ''' </summary>
    Public Function PublicNetworkConnect(ByVal network As IMNetworkType, ByVal Status As IMUserStatus) As Boolean
        Dim ret As Boolean
        Dim policy As PublicNetworkAccountPolicy
        If network <> IMNetworkType.IMNetworkTypeAll Then
            policy = iConnectedPolicy.PublicNetwork(network)
        Else
            policy = PublicNetworkAccountPolicy.FullAccess
        End If
        If policy <> PublicNetworkAccountPolicy.Disabled Then
            Dim rootGroup As New IMGroup
            If Not bUsingMSP Then
                If Not bUnconnected Then
                    If Status = IMUserStatus.IMUserStatusOffline Then
                        Throw New InvalidCallException("You cannot connect using offline status")
                    End If
                    If Not iConnected Then
                        ErrorNotConnected()
                        Err.Raise(errLastError, , iLastError)
                        Exit Function
                    End If
                    If network = IMNetworkType.IMNetworkTypePrivate Then
                        ErrorInvalidCall()
                        Err.Raise(errLastError, , iLastError)
                        Exit Function
                    End If
                Else
                    If Not iAllGroupsByName.ContainsKey("") Then
                        rootGroup.Parent = Me
                        rootGroup.SetGroupName("")
                        iAllGroupsByName.Add("", rootGroup)
                        iAllGroups.Add(GetUniqueId(rootGroup.GroupName, -1), rootGroup)
                    End If
                End If
            End If
            Select Case network
                Case IMNetworkType.IMNetworkTypeJabber
                    ret = ConnectJAB(True, Status)
                Case IMNetworkType.IMNetworkTypeAOLICQ
                    destAOL = Status
                    ret = ConnectAOL(True, Status)
                Case IMNetworkType.IMNetworkTypeMSN
                    destMSN = Status
                    ret = ConnectMSN(True, Status)
                Case IMNetworkType.IMNetworkTypeYHO
                    destYHO = Status
                    ret = ConnectYHO(True, Status)
                Case IMNetworkType.IMNetworkTypeAll

                    destAOL = Status
                    destMSN = Status
                    destYHO = Status
                    destJAB = Status
                    ' Or is used instead of OrElse, so every network is tried even after one has
                    ' succeeded.
                    ret = ConnectJAB(False, Status) Or _
                    ConnectAOL(False, Status) Or _
                    ConnectMSN(False, Status) Or _
                    ConnectYHO(False, Status)

                Case Else
                    ret = False

            End Select
        Else
            ErrorNetworkPolicy()
            Err.Raise(errLastError, , iLastError)
        End If
        Return ret
    End Function

    Public Sub PublicNetworkDisconnect(ByVal network As IMNetworkType)
        If Not bUnconnected Then
            If Not iConnected And Not bUsingMSP Then
                ErrorNotConnected()
                Err.Raise(errLastError, , iLastError)
                Exit Sub
            End If
        End If
        ' The private network cannot be disconnected here; Disconnect or SetStatus handle it.
        If network = IMNetworkType.IMNetworkTypePrivate Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
            Exit Sub
        End If
        iIntegrationManager.TerminateManager(network)
        If Not ImOnlineAtAnything() Then
        End If
    End Sub

    ''' <summary>
    ''' Needs an "AOLEnabled" setting whose first byte is 1, plus an "AOL" setting holding the
    ''' username and then the password. With bThrow False, a network that is not enabled returns
    ''' False without raising. The result is True once the manager has been created.
    ''' </summary>
    Friend Function ConnectAOL(ByRef bThrow As Boolean, ByVal Status As IMUserStatus) As Boolean
        If Not Settings.Exists("AOLEnabled") Then
            If bThrow Then
                ErrorNetworkNotEnabled("AOL/ICQ")
                Err.Raise(errLastError, , iLastError)
            End If
        Else
            Dim enabledValue As Object = Settings.Item(UCase("AOLEnabled")).Value
            Dim pu As PacketUtil = New PacketUtil(CType(enabledValue, Byte()))
            If pu.getByte() <> 1 Then
                If bThrow Then
                    ErrorNetworkNotEnabled("AOL/ICQ")
                    Err.Raise(errLastError, , iLastError)
                End If
            Else
                Dim s As IMSetting = Settings.Item("AOL")
                Dim p As PacketUtil = New PacketUtil(CType(s.Value, Byte()))
                If Not s Is Nothing Then
                    Dim Username As String = p.getString
                    Dim Password As String = p.getString
                    iIntegrationManager.CreateManager(IMNetworkType.IMNetworkTypeAOLICQ, Username, Password, Status)
                    Return True
                Else
                    If bThrow Then
                        ErrorNetworkNotEnabled("AOL/ICQ")
                        Err.Raise(errLastError, , iLastError)
                    End If
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Same rules as ConnectAOL, using the MSNEnabled and MSN settings.
    ''' </summary>
    Friend Function ConnectMSN(ByRef bThrow As Boolean, ByVal Status As IMUserStatus) As Boolean
        If Not Settings.Exists("MSNEnabled") Then
            If bThrow Then
                ErrorNetworkNotEnabled("MSN")
                Err.Raise(errLastError, , iLastError)
            End If
        Else
            Dim enabledValue As Object = Settings.Item(UCase("MSNEnabled")).Value
            Dim pu As PacketUtil = New PacketUtil(CType(enabledValue, Byte()))
            If pu.getByte() <> 1 Then
                If bThrow Then
                    ErrorNetworkNotEnabled("MSN")
                    Err.Raise(errLastError, , iLastError)
                End If
            Else
                Dim s As IMSetting = Settings.Item("MSN")
                Dim p As PacketUtil = New PacketUtil(CType(s.Value, Byte()))
                If Not s Is Nothing Then
                    Dim Username As String = p.getString
                    Dim Password As String = p.getString
                    iIntegrationManager.CreateManager(IMNetworkType.IMNetworkTypeMSN, Username, Password, Status)
                    Return True
                Else
                    If bThrow Then
                        ErrorNetworkNotEnabled("MSN")
                        Err.Raise(errLastError, , iLastError)
                    End If
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Same rules as ConnectAOL, using the YHOEnabled and YHO settings.
    ''' </summary>
    Friend Function ConnectYHO(ByRef bThrow As Boolean, ByVal Status As IMUserStatus) As Boolean
        If Not Settings.Exists("YHOEnabled") Then
            If bThrow Then
                ErrorNetworkNotEnabled("YHO")
                Err.Raise(errLastError, , iLastError)
            End If
        Else
            Dim enabledValue As Object = Settings.Item(UCase("YHOEnabled")).Value
            Dim pu As PacketUtil = New PacketUtil(CType(enabledValue, Byte()))
            If pu.getByte() <> 1 Then
                If bThrow Then
                    ErrorNetworkNotEnabled("YHO")
                    Err.Raise(errLastError, , iLastError)
                End If
            Else
                Dim s As IMSetting = Settings.Item("YHO")
                Dim p As PacketUtil = New PacketUtil(CType(s.Value, Byte()))
                If Not s Is Nothing Then
                    Dim Username As String = p.getString
                    Dim Password As String = p.getString
                    iIntegrationManager.CreateManager(IMNetworkType.IMNetworkTypeYHO, Username, Password, Status)
                    Return True
                Else
                    If bThrow Then
                        ErrorNetworkNotEnabled("YHO")
                        Err.Raise(errLastError, , iLastError)
                    End If
                End If
            End If
        End If
    End Function
    Friend Sub setMSPAccount(ByVal user As String, ByVal pass As String)
        userMSP = user
        passMSP = pass
    End Sub
    ''' <summary>
    ''' Same rules as ConnectAOL, using the JABEnabled and JAB settings.
    ''' </summary>
    Friend Function ConnectJAB(ByRef bThrow As Boolean, ByVal Status As IMUserStatus) As Boolean
        If Not Settings.Exists("JABEnabled") Then
            If bThrow Then
                ErrorNetworkNotEnabled("JABBER")
                Err.Raise(errLastError, , iLastError)
            End If
        Else
            Dim enabledValue As Object = Settings.Item(UCase("JABEnabled")).Value
            Dim pu As PacketUtil = New PacketUtil(CType(enabledValue, Byte()))
            If pu.getByte() <> 1 Then
                If bThrow Then
                    ErrorNetworkNotEnabled("JABBER")
                    Err.Raise(errLastError, , iLastError)
                End If
            Else
                Dim s As IMSetting = Settings.Item("JAB")
                Dim p As PacketUtil = New PacketUtil(CType(s.Value, Byte()))
                If Not s Is Nothing Then
                    Dim Username As String = p.getString
                    Dim Password As String = p.getString
                    iIntegrationManager.CreateManager(IMNetworkType.IMNetworkTypeJabber, Username, Password, Status)
                    Return True
                Else
                    If bThrow Then
                        ErrorNetworkNotEnabled("JABBER")
                        Err.Raise(errLastError, , iLastError)
                    End If
                End If
            End If
        End If
    End Function

    Friend Function IsUserInMyContacts(ByRef Username As String, ByRef network As IMNetworkType) As Boolean
        Dim c As IMContact = iMyContacts.FindItem(Username, network)
        If c Is Nothing Then
            Return False
        End If
        Return True
    End Function

    Friend Sub ErrorGroupNotFound()
        iLastError = "Group Not Found"
        errLastError = IMErrorCode.IMErrorCode_GroupNotFound
    End Sub

    Friend Sub ErrorUserAlreadyInMyList()
        iLastError = "Contact is already in my contact list"
        errLastError = NorviTro.IMErrorCode.IMErrorCode_ContactAlreadyInMyList
    End Sub

    Friend Sub ErrorUserNotInGroup()
        iLastError = "Contact is not on the group"
        errLastError = IMErrorCode.IMErrorCode_ContactNotInGroup
    End Sub

    Friend Sub ErrorNetworkPolicy()
        iLastError = "Your network policy does not allow you to perform this action"
        errLastError = IMErrorCode.IMErrorCode_NetworkPolicy
    End Sub

    Friend Sub ErrorInvalidCall()
        iLastError = "Invalid Call"
        errLastError = IMErrorCode.IMErrorCode_Invalid_Call
    End Sub

    Friend Sub ErrorNotConnected()
        iLastError = "Operation invalid when user is offline"
        errLastError = IMErrorCode.IMErrorCode_NotConnected
    End Sub

    Friend Sub ErrorNetworkNotEnabled(ByRef nt As String)
        iLastError = "Public network not enabled: " + nt
        errLastError = IMErrorCode.IMErrorCode_NetworkNotEnabled
    End Sub

    Friend Sub ErrorInvalidKey()
        iLastError = "Your product key is invalid"
        errLastError = IMErrorCode.IMErrorCode_InvalidKey
    End Sub
    Friend Sub ErrorCompatibilities()
        iLastError = "Compatibilities are not allowed in this network."
        errLastError = IMErrorCode.IMErrorCode_Not_Allowed
    End Sub

    Friend Sub ErrorConnecTooFast()
        iLastError = "The current SDK license is limited to one connection every two seconds"
        errLastError = IMErrorCode.IMErrorCode_ConnectingTooFast
    End Sub

    Friend Sub ErrorContactNotFound()
        iLastError = "Contact is not in the contact list."
        errLastError = IMErrorCode.IMErrorCode_ContactNotInList
    End Sub

    Friend Sub RaiseAddFailed(ByRef Username As String, ByVal code As IMErrorCode, ByVal desc As String, ByRef contactType As IMNetworkType)
        Try
            RaiseEvent AddContactFailed(Username, code, desc, contactType)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseAddOk(ByRef imc As IMContact)
        Try
            RaiseEvent AddContactSuccessful(imc)
            If gruposContactosAgregados.ContainsKey(imc.Username) Then
                RaiseEvent ContactReceivedToGroup(imc, gruposContactosAgregados(imc.Username))
                gruposContactosAgregados.Remove(imc.Username)
            End If
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is sent unless the "REC" setting exists. The entry goes out as command 120. The
    ''' buffer holds the longest text message as description, with its UTF-16 copy.
    ''' </summary>
    Friend Sub SaveToLog(ByRef objType As Int16, ByRef ObjID As Int32, ByRef Username As String, ByRef Title As String, ByRef Description As String, ByRef Sent As Byte)
        Dim recSetting As IMSetting = iSettings.Item("REC")
        If Not recSetting Is Nothing Then
            Dim BufOut(30100) As Byte
            Dim p As New PacketUtil(BufOut)
            p.addInt(objType)
            p.addLong(ObjID)
            p.addString(Username)
            p.addString(Title)
            p.addString(Description)
            p.addByte(Sent)
            ' When either text holds a character above U+00FF, UTF-16 copies of the title and the
            ' description follow, each preceded by its length in bytes. Example: a description of
            ' "€" adds the Long 2 and then the bytes AC 20.
            If esDoubleByte(Title) Or esDoubleByte(Description) Then
                Dim enc As System.Text.Encoding = System.Text.Encoding.Unicode
                Dim titleBytes As Byte() = enc.GetBytes(Title)
                p.addLong(titleBytes.Length)
                p.addBA(titleBytes)
                Dim descriptionBytes As Byte() = enc.GetBytes(Description)
                p.addLong(descriptionBytes.Length)
                p.addBA(descriptionBytes)
            End If

            ReDim Preserve BufOut(p.getCursor - 1)
            CmdSend(120, BufOut)
        End If
    End Sub
    ''' <summary>
    ''' UTF-16LE puts a character's high byte at every odd index, so any non-zero odd byte means a
    ''' character above U+00FF. "é" (E9 00) returns False, "€" (AC 20) returns True, and an empty
    ''' string returns False.
    ''' </summary>
    Private Function esDoubleByte(ByVal unicodeString As String) As Boolean
        Dim myEncoder As System.Text.Encoding = System.Text.Encoding.Unicode
        Dim bdata As Byte() = myEncoder.GetBytes(unicodeString)
        Dim pos As Integer
        pos = 1
        Dim isDoubleByte As Boolean = False
        While pos < bdata.Length And isDoubleByte = False
            If bdata(pos) <> 0 Then isDoubleByte = True
            pos = pos + 2
        End While
        Return isDoubleByte
    End Function

#Region "AddContact (generales)"
    Public Sub AddContact(ByVal Username As String, ByVal contactType As IMNetworkType, Optional ByVal GroupName As String = "")
        NorviTroTraceSource.TraceEvent(TraceEventType.Information, 0, "AddContact Ref: {0} {1} {2} {3}", cRef.ToString(), Username, contactType.ToString(), GroupName)
        Username = Username.ToLower
        ' MSN and Jabber names get their default domain here, as PublicNetworkAddContact gives
        ' them, so the group kept for RaiseAddOk and the duplicate check use the full name.
        If contactType = IMNetworkType.IMNetworkTypeMSN And Not Username.Contains("@") Then Username &= "@hotmail.com"
        If contactType = IMNetworkType.IMNetworkTypeJabber And Not Username.Contains("@") Then Username &= "@gmail.com"
        ' Federated contacts skip every check below. The name goes out with command 1700, and the
        ' answer comes back as command 2700 in ProcessFedCommands.
        If contactType = IMNetworkType.IMNetworkTypeFederate Then
            Dim cid As New IMFedContact
            cid.iUsername = Username
            Dim bData(800) As Byte
            Dim p As New PacketUtil(bData)
            p.addString(Username)
            ReDim Preserve bData(p.getCursor - 1)
            CmdSend(1700, bData)
            Exit Sub
        End If
        'Verifica si posiblemente quiero cambiar de grupo al contacto
        If Not GroupName Is Nothing Then
            If Not gruposContactosAgregados.ContainsKey(Username) Then
                gruposContactosAgregados.Add(Username, GroupName)

            Else
                gruposContactosAgregados(Username) = GroupName

            End If
        End If
        If contactType = IMNetworkType.IMNetworkTypePrivate Then
            ' Private adds are refused until the contact list has been received, so the duplicate
            ' check below runs against a complete list.
            If Not iCLDone Then
                ErrorInvalidCall()
                Err.Raise(LastError, , LastErrorMsg)
                Exit Sub
            End If
        End If

        If Not contactType = IMNetworkType.IMNetworkTypePrivate Then
            Dim policy As PublicNetworkAccountPolicy = iConnectedPolicy.PublicNetwork(contactType)
            ' Only FixedAccount and FullAccess accept new contacts. AddRestricted,
            ' AddAndChatRestricted and Disabled raise NetworkPolicy.
            If policy <> PublicNetworkAccountPolicy.FixedAccount And policy <> PublicNetworkAccountPolicy.FullAccess Then
                ErrorNetworkPolicy()
                Err.Raise(LastError, , LastErrorMsg)
                Exit Sub
            End If

        End If


        'Verifica si estoy queriendo agregar 2 veces un mismo contacto si es publico
        'Control para msn y resto se hace mas abajo
        If contactType = IMNetworkType.IMNetworkTypePrivate Then
            Dim c As IMITContact = iMyContacts.ItemIMCI(Username, IMNetworkType.IMNetworkTypePrivate)
            If Not c Is Nothing Then
                ErrorUserAlreadyInMyList()
                Err.Raise(LastError, , LastErrorMsg)
                Exit Sub
            End If
        Else
            If IsUserInMyContacts(Username, contactType) Then
                ErrorUserAlreadyInMyList()
                Err.Raise(LastError, , LastErrorMsg)
                Exit Sub
            End If
        End If

        If Not bUnconnected Then
            If Not iConnected Then
                ErrorNotConnected()
                Err.Raise(errLastError, , iLastError)
                Exit Sub
            End If
        End If

        If contactType = IMNetworkType.IMNetworkTypeAll Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
            Exit Sub
        End If

        If GetStatus(contactType) = IMUserStatus.IMUserStatusOffline Then
            ErrorNotConnected()
            Err.Raise(errLastError, , iLastError)
            Exit Sub
        End If


        If Username = "" Then
            ErrorInvalidCall()
            Err.Raise(LastError, , LastErrorMsg)
            Exit Sub
        End If

        Dim imc As New IMSMSContact

        If contactType = IMNetworkType.IMNetworkTypePrivate Then
            If Username = iUsername Then
                ErrorInvalidCall()
                Err.Raise(errLastError, , iLastError)
                Exit Sub
            End If
            ' SearchUsers holds pending private adds until the server answers with the user's
            ' info. A second add of the same name before that answer throws, because
            ' Dictionary.Add rejects a duplicate key.
            SearchUsers.Add(Username, GroupName)
            Dim bData(Len(Username) + 1) As Byte
            Dim p As New PacketUtil(bData)
            p.addString(Username)
            ' A user who has already asked us for authorization is authorized as part of being
            ' added.
            If PendientesAutorizacion.Contains(Username.ToLower) Then
                iAllContacts.GetContact(Username, IMNetworkType.IMNetworkTypePrivate).Authorize()
                PendientesAutorizacion.Remove(Username.ToLower)
            End If
            CmdSend(USERINFO_NAME, bData)
        ElseIf contactType = IMNetworkType.IMNetworkTypeSMS Then
            imc.InitContact(Username + "|" + Username)
            imc.iParent = Me
            iAllContacts.Add(imc, IMNetworkType.IMNetworkTypeSMS)
            imc.IMContactInterface_AddToGroup(GroupName)
            RaiseAddOk(imc.GetIMC)
        Else 'NO ES PRIVATE NO ES FIN DE PRESENCIA
            PublicNetworkAddContact(contactType, Username, GroupName)
        End If
    End Sub
#End Region
    Friend Function VerifyInGroupOrRaiseError(ByRef contact As IMContact, ByRef szGroupName As String) As Boolean
        Dim g As IMGroup = GetGroup(LCase(szGroupName))
        If g Is Nothing Then
            ErrorGroupNotFound()
            Err.Raise(errLastError, , iLastError)
            Exit Function
        End If
        If IsUserInGroup(contact.NetworkType, contact.id, szGroupName) Then
            Return True
        Else
            ErrorUserNotInGroup()
            Err.Raise(errLastError, , iLastError)
            Exit Function
        End If
    End Function
    Friend Sub InitCollections()
        ' In serverless or MSP mode the settings and the user profile exist only locally, so they
        ' are created here.
        If bUnconnected Or bUsingMSP Then
            iSettings = New IMSettings
            iSettings.Parent = Me
            iConnectedUser = New IMUserProfile
            iConnectedUser.Parent = Me
        End If
        iAllContacts = New IMContacts
        iAllContacts.Parent = Me
        iMyContacts = New IMContacts
        iMyContacts.Parent = Me
        iUnContacts = New Dictionary(Of Int32, IMUnknownContact)
        iAllFileTransfers = New Dictionary(Of String, IMFileTransfer)
        iAllGroups = New Dictionary(Of Int32, IMGroup)
        iAllGroupsByName = New Dictionary(Of String, IMGroup)
        AOLRenamedCol = New Dictionary(Of Int32, String)
        MSNRenamedCol = New Dictionary(Of Int32, String)
        ICQRenamedCol = New Dictionary(Of Int32, String)
        YHORenamedCol = New Dictionary(Of Int32, String)
        JABRenamedCol = New Dictionary(Of Int32, String)
    End Sub

    Friend Function GetMsnDisplayName() As String
        Return iIntegrationManager.savedMFN
    End Function

    Friend Sub SetMsnDisplayName(ByRef NewName As String)
        If Not iIntegrationManager.bMSNOnline Then
            ErrorNotConnected()
            Err.Raise(errLastError, , iLastError)
            Exit Sub
        End If
        If Len(NewName) < 1 Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
            Exit Sub
        End If
        iIntegrationManager.savedMFN = NewName
        iIntegrationManager.MSN.SetFriendlyName(NewName)
    End Sub
    ''' <summary>
    ''' Every call builds a new server object and integration manager, and discards settings,
    ''' contacts, groups, transfers and rename caches. Existing AOL, Jabber and Yahoo! sessions are
    ''' terminated first.
    ''' </summary>
    Friend Sub InitAll()
        bInitialized = True
        Server = New TESecurity(cRef, iConnectionMode)
        SearchUsers = New Dictionary(Of String, String)
        If iConnected Then
            Disconnect()
        End If
        iCLDone = False
        iConnected = False
        If Not iIntegrationManager Is Nothing Then
            If Not iIntegrationManager.AOL Is Nothing Then iIntegrationManager.TerminateManager(IMNetworkType.IMNetworkTypeAOLICQ)
            If Not iIntegrationManager.JAB Is Nothing Then iIntegrationManager.TerminateManager(IMNetworkType.IMNetworkTypeJabber)
            If Not iIntegrationManager.YHO Is Nothing Then iIntegrationManager.TerminateManager(IMNetworkType.IMNetworkTypeYHO)
        End If
        iIntegrationManager = New IMIntegrationManager
        iIntegrationManager.Parent = Me
        iSettings = New IMSettings
        iSettings.Parent = Me
        InitCollections()
    End Sub

    ''' <summary>
    ''' Not available in serverless mode. The transfer id is the tick count as text. The size goes
    ''' through CInt, so a file larger than Integer.MaxValue bytes throws OverflowException. The
    ''' transfer is registered in AllFT before command 1401 (id and key) is sent.
    ''' </summary>
    Friend Function StartFT(ByRef filePath As String, ByRef imc As IMContact) As IMFileTransfer
        Dim f As IMFileTransfer = Nothing
        If bUnconnected Then
            ErrorInvalidCall()
            Err.Raise(errLastError, , iLastError)
            Exit Function
        End If
        Dim fs As New Scripting.FileSystemObject
        Dim file As Scripting.File = fs.GetFile(filePath)
        If file Is Nothing Then
            Return Nothing
        End If
        f = New IMFileTransfer
        f.Init(Me, imc.id, file.Name, CInt(file.Size), CStr(GetTickCount), FTMngr.GetRandomKey, "", False, filePath, imc.NetworkType)

        Dim BufOut(1000) As Byte
        Dim p As New PacketUtil(BufOut)
        With p
            .addString(f.FileName)
            .addLong(f.FileSize)
            .addString(f.TunelID)
            .addBA(f.Key)
            .addString(AuxUtils.IP2String(AuxUtils.LocalIP(0)))
        End With
        ReDim Preserve BufOut(p.getCursor - 1)
        AllFT.Add(f.id, f)
        Dim myBuf(1000) As Byte
        Dim myPack As New PacketUtil(myBuf)
        myPack.addString(f.id)
        myPack.addBA(f.Key)
        ReDim Preserve myBuf(myPack.getCursor - 1)
        CmdSend(1401, myBuf)
        StartFT = f
    End Function

    Friend Sub RaiseFileTransferFailed(ByVal FileTransfer As IMFileTransfer, ByRef Description As String)
        Try
            RaiseEvent FileTransferFailed(FileTransfer.ParentContact, FileTransfer)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaisePublicNetworkContactListCompleted(ByRef network As IMNetworkType)
        Try
            Select Case network
                Case IMNetworkType.IMNetworkTypeAOLICQ
                    AimListCompleted = True
                Case IMNetworkType.IMNetworkTypeJabber
                    JabListCompleted = True
                Case IMNetworkType.IMNetworkTypeMSN
                    MsnListCompleted = True
                Case IMNetworkType.IMNetworkTypeSMS
                    SmsListCompleted = True
                Case IMNetworkType.IMNetworkTypeYHO
                    YhoListCompleted = True
            End Select
            loguearCLCompleted(network)
            RaiseEvent PublicNetworkContactListCompleted(network)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Sub RaiseIsTypingReceived(ByRef imc As IMContact, ByRef IsTyping As Boolean)
        Try
            RaiseEvent IsTypingReceived(imc, IsTyping)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
        End Try
    End Sub

    Friend Function Username() As String
        Return iUsername
    End Function

    Friend Function Password() As String
        Return iPwd
    End Function
    Friend Function GetNtwrk() As String
        Return Serial2
    End Function

    Friend Function LoginIp() As String
        Return LoginServer
    End Function

    Friend Function VoiceVideoServer() As String
        Return WebSer
    End Function

    Friend Sub SetWebRes(ByRef ip As Int32)
        WebSerRes = ip
    End Sub

    Friend Sub ErrorNotAllowed()
        iLastError = "Not allowed."
        errLastError = IMErrorCode.IMErrorCode_Not_Allowed
    End Sub

    ''' <summary>
    ''' The key is NetworkType &amp; ":" &amp; Username and must match how IMContacts keys its
    ''' entries.
    ''' </summary>
    Friend Function containsIMCI(ByVal imci As _IMContactInterface) As Boolean
        Return iAllContacts.containsKey(imci.NetworkType & ":" & imci.Username)
    End Function

    Friend Function GetIMC(ByRef imci As _IMContactInterface) As IMContact
        If containsIMCI(imci) Then
            Return iAllContacts.Item(imci.Username, imci.NetworkType)
        End If
        Return Nothing
    End Function

    Friend Function cAllContacts(ByVal userOrId As Object, ByRef ntw As IMNetworkType) As _IMContactInterface
        cAllContacts = Nothing
        If Not AllContacts.FindItem(userOrId, ntw) Is Nothing Then
            cAllContacts = AllContacts.FindItem(userOrId, ntw).GetIMCI
        End If
    End Function

    Friend Function cMyContacts(ByVal userOrId As Object, ByVal ntw As IMNetworkType) As _IMContactInterface
        cMyContacts = Nothing
        If Not MyContacts.FindItem(userOrId, ntw) Is Nothing Then
            cMyContacts = MyContacts.FindItem(userOrId, ntw).GetIMCI
        End If
    End Function

    ''' <summary>
    ''' The event is raised only when the typing state actually changes.
    ''' </summary>
    Friend Sub ReceivedTyping(ByVal imc As _IMContactInterface, ByRef isIt As Boolean)
        If imc.IsItTyping <> isIt Then
            imc.SetTyping(isIt)
            RaiseIsTypingReceived(imc.GetIMC, isIt)
        End If
    End Sub

    Private intObject As cInternalObject
    Friend Function GetInternalObject() As cInternalObject
        If intObject Is Nothing Then
            intObject = New cInternalObject
            intObject.SetParent(Me)
        End If
        Return intObject
    End Function

    Friend Function GetServer() As TESecurity
        Return Server
    End Function

    ''' <summary>
    ''' When the profile does not require authorization for this network, the request is accepted
    ''' automatically and the host never sees it.
    ''' </summary>
    Friend Sub RaiseAuthReceived(ByVal imc As _IMContactInterface)
        If iConnectedUser.GetAuth(imc.NetworkType) Then
            Try
                RaiseEvent AuthorizationRequestReceived(imc.GetIMC)
            Catch ex As Exception
                NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
            End Try

        Else
            imc.Authorize(True)
        End If
    End Sub

    ''' <summary>
    ''' Stores a contact's display name on the server. A cached id is renamed, and an unknown one is
    ''' added under the root with the network's object type. Either way, the local cache ends up
    ''' holding the new name. Numeric AOL/ICQ usernames use the ICQ cache.
    ''' </summary>
    Friend Sub SaveRenamed(ByRef imc As _IMContactInterface)
        Dim col As Dictionary(Of Integer, String) = Nothing
        Dim objType As Int16
        Select Case imc.NetworkType
            Case IMNetworkType.IMNetworkTypeAOLICQ
                objType = 50
                If IsNumeric(imc.Username) Then
                    col = ICQRenamedCol
                Else
                    col = AOLRenamedCol
                End If

            Case IMNetworkType.IMNetworkTypeMSN
                objType = 51
                col = MSNRenamedCol

            Case IMNetworkType.IMNetworkTypeYHO
                objType = 61
                col = YHORenamedCol

            Case IMNetworkType.IMNetworkTypeJabber
                objType = 71
                col = JABRenamedCol
        End Select
        Dim id As Integer = GetInternalObject.GetInternalId(imc.GetIMC)
        Dim s As String = imc.DisplayName
        If col.ContainsKey(id) Then
            RenameObject(objType, id, s)
            ' Removed here so that the Add below never meets an existing key.
            col.Remove(id)
        Else
            AddObject(iPersonasRoot, objType, id, s)
        End If
        col.Add(id, s)
    End Sub

    ''' <summary>
    ''' Networks without a rename cache, such as private and SMS, are left unchanged.
    ''' </summary>
    Friend Sub GetRenamed(ByVal imc As _IMContactInterface)
        Dim col As Dictionary(Of Integer, String) = Nothing
        Select Case imc.NetworkType
            Case IMNetworkType.IMNetworkTypeAOLICQ
                If IsNumeric(imc.Username) Then
                    col = ICQRenamedCol
                Else
                    col = AOLRenamedCol
                End If

            Case IMNetworkType.IMNetworkTypeMSN
                col = MSNRenamedCol

            Case IMNetworkType.IMNetworkTypeYHO
                col = YHORenamedCol

            Case IMNetworkType.IMNetworkTypeJabber
                col = JABRenamedCol
        End Select

        If Not col Is Nothing Then
            If col.ContainsKey(GetInternalObject.GetInternalId(imc.GetIMC)) Then
                imc.SetRenamed(col(GetInternalObject.GetInternalId(imc.GetIMC)))
            End If
        End If
    End Sub

    Private AOLRenamedCol As Dictionary(Of Integer, String)
    Private ICQRenamedCol As Dictionary(Of Integer, String)
    Private YHORenamedCol As Dictionary(Of Integer, String)
    Private MSNRenamedCol As Dictionary(Of Integer, String)
    Private JABRenamedCol As Dictionary(Of Integer, String)
    Private MSPRenamedCol As Dictionary(Of Integer, String)
    Private nCachePacket As Short
    ''' <summary>
    ''' Object types: 50 AOL, 52 ICQ, 51 MSN, 61 Yahoo! and 71 Jabber. Any other type is ignored and
    ''' returns the default network value. The cached name is inserted or replaced, and a live
    ''' contact with that internal id is updated and announced through StatusChanged.
    ''' </summary>
    Friend Function SetRenamed(ByRef ntype As Integer, ByRef id As Integer, ByRef Value As String) As IMNetworkType
        Dim col As Dictionary(Of Integer, String) = Nothing
        Dim ret As IMNetworkType

        Select Case ntype
            Case 50 'aol
                col = AOLRenamedCol
                ret = IMNetworkType.IMNetworkTypeAOLICQ
            Case 52 'ICQ
                col = ICQRenamedCol
                ret = IMNetworkType.IMNetworkTypeAOLICQ
            Case 51 'MSN
                col = MSNRenamedCol
                ret = IMNetworkType.IMNetworkTypeMSN
            Case 61 'Yahoo
                col = YHORenamedCol
                ret = IMNetworkType.IMNetworkTypeYHO
            Case 71 'Jabber
                col = JABRenamedCol
                ret = IMNetworkType.IMNetworkTypeJabber
        End Select
        Dim imc As IMContact
        If col Is Nothing Then
            Exit Function
        End If
        If Not col.ContainsKey(id) Then
            col.Add(id, Value)
        Else
            col(id) = Value
        End If
        imc = Nothing
        'Permite cambiar el estado
        If GetStatus(ret) Then
            If GetByOldId(ret, id, imc) Then
                imc.GetIMCI.SetRenamed(Value)
                Try
                    RaiseEvent StatusChanged(imc)
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Linear scan of AllContacts; the first match wins.
    ''' </summary>
    Friend Function GetByOldId(ByRef ntype As IMNetworkType, ByRef id As Integer, ByRef imc As IMContact) As Boolean
        For Each c As IMContact In AllContacts
            If ntype = c.NetworkType Then
                If GetInternalObject.GetInternalId(c) = id Then
                    imc = c
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    Friend Sub ErrorNetwork()
        iLastError = "Network Error"
        errLastError = IMErrorCode.IMErrorCode_NetworkError
    End Sub

    Friend Sub SetUnconnected(ByRef bUnc As Boolean)
        bUnconnected = bUnc
    End Sub

    Friend Sub SavePacketToFile(ByRef fnam As String, ByRef buffer() As Byte)
        Dim f As Short = FreeFile()
        FileOpen(f, fnam, OpenMode.Binary, OpenAccess.Write)
        FilePut(f, buffer)
        FileClose(f)
    End Sub

    Friend Function getMyStatus() As Short
        Return iStatus
    End Function

    Friend Sub SetLid(ByRef newlid As Int32)
        lId = newlid
    End Sub

    ''' <summary>
    ''' Maps the MSN bits of FUNC onto MSNnetwPolicy. 32768 takes precedence and gives
    ''' AddAndChatRestricted. 8192 together with 16384 gives AddRestricted, 16384 alone gives
    ''' FixedAccount, 8192 alone gives FullAccess, and neither gives Disabled. Example: 24576 (8192
    ''' + 16384) gives AddRestricted, and 40960 (8192 + 32768) gives AddAndChatRestricted.
    ''' </summary>
    Private Sub PoliticaParaMSN(ByVal funcValue As Integer)
        If ((funcValue And 32768) <> 0) Then
            MSNnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted
        Else
            If ((funcValue And 8192) > 0) And ((funcValue And 16384) > 0) Then
                MSNnetwPolicy = PublicNetworkAccountPolicy.AddRestricted
            Else
                If ((funcValue And 16384) <> 0) Then
                    MSNnetwPolicy = PublicNetworkAccountPolicy.FixedAccount
                Else
                    If ((funcValue And 8192) <> 0) Then
                        MSNnetwPolicy = PublicNetworkAccountPolicy.FullAccess
                    Else
                        MSNnetwPolicy = PublicNetworkAccountPolicy.Disabled
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same scheme for AOL/ICQ, using 65536 for access, 131072 for a fixed account and 262144 for
    ''' restricted add and chat. Example: 196608 (65536 + 131072) gives AddRestricted.
    ''' </summary>
    Private Sub PoliticaParaAIM(ByVal funcValue As Integer)
        If ((funcValue And 262144)) <> 0 Then
            Me.AOLnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted
        Else
            If ((funcValue And 65536)) > 0 And ((funcValue And 131072)) > 0 Then
                Me.AOLnetwPolicy = PublicNetworkAccountPolicy.AddRestricted
            Else

                If ((funcValue And 131072)) <> 0 Then
                    Me.AOLnetwPolicy = PublicNetworkAccountPolicy.FixedAccount
                Else
                    If ((funcValue And 65536)) <> 0 Then
                        Me.AOLnetwPolicy = PublicNetworkAccountPolicy.FullAccess
                    Else
                        Me.AOLnetwPolicy = PublicNetworkAccountPolicy.Disabled
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same scheme for Yahoo!, using 524288, 1048576 and 2097152 in the same roles.
    ''' </summary>
    Private Sub PoliticaParaYahoo(ByVal funcValue As Integer)
        If ((funcValue And 2097152)) <> 0 Then
            Me.YHOnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted
        Else
            If ((funcValue And 524288) > 0) And ((funcValue And 1048576) > 0) Then
                Me.YHOnetwPolicy = PublicNetworkAccountPolicy.AddRestricted
            Else
                If ((funcValue And 1048576)) <> 0 Then
                    Me.YHOnetwPolicy = PublicNetworkAccountPolicy.FixedAccount
                Else
                    If ((funcValue And 524288)) <> 0 Then
                        Me.YHOnetwPolicy = PublicNetworkAccountPolicy.FullAccess
                    Else
                        Me.YHOnetwPolicy = PublicNetworkAccountPolicy.Disabled
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same scheme for Jabber, using 4194304, 8388608 and 16777216 in the same roles.
    ''' </summary>
    Private Sub PoliticaParaJabber(ByVal funcValue As Integer)
        If ((funcValue And 16777216)) <> 0 Then
            Me.JABnetwPolicy = PublicNetworkAccountPolicy.AddAndChatRestricted
        Else
            If ((funcValue And 4194304) > 0) And ((funcValue And 8388608) > 0) Then
                Me.JABnetwPolicy = PublicNetworkAccountPolicy.AddRestricted
            Else
                If ((funcValue And 8388608)) <> 0 Then
                    Me.JABnetwPolicy = PublicNetworkAccountPolicy.FixedAccount
                Else
                    If ((funcValue And 4194304)) <> 0 Then
                        Me.JABnetwPolicy = PublicNetworkAccountPolicy.FullAccess
                    Else
                        Me.JABnetwPolicy = PublicNetworkAccountPolicy.Disabled
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' SMS uses a single bit: 268435456 gives FullAccess, and anything else gives Disabled.
    ''' </summary>
    Private Sub PoliticaParaSMS(ByVal funcValue As Integer)
        If ((funcValue And 268435456) <> 0) Then
            Me.SMSnetwPolicy = PublicNetworkAccountPolicy.FullAccess
        Else
            Me.SMSnetwPolicy = PublicNetworkAccountPolicy.Disabled
        End If
    End Sub

    ''' <summary>
    ''' The manager-authorization flag (bit 536870912) and all network policies are taken from FUNC
    ''' only when EsCincoCero is set. Otherwise the FullAccess defaults from the constructor stay in
    ''' force.
    ''' </summary>
    Friend Sub setFuncSettings(ByVal funcValue As Integer)
        If EsCincoCero Then
            If (funcValue And 536870912) <> 0 Then
                Me.bAutManager = True
            Else
                Me.bAutManager = False
            End If
            PoliticaParaMSN(funcValue)
            PoliticaParaAIM(funcValue)
            PoliticaParaYahoo(funcValue)
            PoliticaParaJabber(funcValue)
            PoliticaParaSMS(funcValue)
        End If
    End Sub

    ''' <summary>
    ''' The lowercase name key moves to the new name. The server copy is renamed only outside
    ''' serverless mode, and the integration manager is told as well.
    ''' </summary>
    Friend Sub RenameFolder(ByVal OldName As String, ByVal NewName As String)
        Dim grp As IMGroup = Nothing
        If iAllGroupsByName.ContainsKey(LCase(OldName)) Then
            grp = iAllGroupsByName.Item(LCase(OldName))
        End If
        If Not grp Is Nothing Then
            iAllGroupsByName.Add(LCase(NewName), grp)
            iAllGroupsByName.Remove(LCase(OldName))
            grp.SetGroupName(NewName)
            If Not bUnconnected Then
                RenameObject(103, grp.id, NewName)
            End If
            If Not iIntegrationManager Is Nothing Then
                iIntegrationManager.RenameFolder(OldName, NewName)
            End If
        End If
    End Sub

#Region "Contact Information Updated Event Handling"

    Friend Sub RaiseContactInformationUpdated(ByRef imc As IMContact)
        If cinfocoll Is Nothing Then
            cinfocoll = New List(Of IMContact)
        End If
        cinfocoll.Add(imc)
        ' Each call replaces tmrInfo. Reassigning a WithEvents field unhooks the old timer's
        ' handler, so only the newest timer reaches tmrInfo_Elapsed. Updates that arrive less than
        ' 100 ms apart are delivered together in one batch, 100 ms after the last of them.
        tmrInfo = New System.Timers.Timer
        tmrInfo.Interval = 100
        tmrInfo.Enabled = True
    End Sub

    Private WithEvents tmrInfo As System.Timers.Timer
    Private cinfocoll As List(Of IMContact)
    ''' <summary>
    ''' Bits taken from the key: 1 serverless mode, 2 connect regardless of FUNC, 4 no reconnect
    ''' limit, 8 InternalObject allowed, 16 MSP preconfiguration.
    ''' </summary>
    Private ExtraInfo As Integer 'guarda informacion xtra para signos
    Friend bUnconnected As Boolean
    ' true indica si se uso msp para la fase de preocnfiguracion
    Private bUsingMSP As Boolean
    Private errLastError As IMErrorCode
    Private bInitialized As Boolean

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the host receives
    ''' ContactInformationUpdated on that thread and not on the caller's. AutoReset is on by
    ''' default, and disabling the timer first makes it fire once per batch.
    ''' </summary>
    Private Sub tmrInfo_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrInfo.Elapsed
        Try
            tmrInfo.Enabled = False
            For Each x As IMContact In cinfocoll
                Try
                    RaiseEvent ContactInformationUpdated(x)
                Catch ex As Exception
                    NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Front-end application Exception {1}", cRef.ToString, ex)
                End Try
            Next
            ' Dropping the list makes the next update start a fresh batch;
            ' RaiseContactInformationUpdated creates a new list when it finds none.
            cinfocoll = Nothing
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' The host learns of the lost network before its contacts are cleaned, so handlers can still
    ''' read them.
    ''' </summary>
    Private Sub iIntegrationManager_Disconnected(ByRef NetworkType As IMNetworkType, ByVal reason As IMErrorCode) Handles iIntegrationManager.Disconnected
        Try
            RaiseDisconnectedFromNetwork(NetworkType, reason)
            iIntegrationManager.CleanContacts(NetworkType)
        Catch ex As Exception
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", cRef.ToString, ex)
        End Try
    End Sub
End Class

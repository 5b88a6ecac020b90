' Wraps one secure file transfer tunnel between the local IMApp and a contact, identified by its
' tunnel ID and exposed to COM. Init stores the request details with Requested status. Outgoing
' files then start with StartSend, and incoming requests are answered with Accept, Deny or Cancel.
' Each answer sends a SecureFileTransfer message carrying the tunnel ID to the contact. The byte
' transfer itself runs in a CFileTransfer from the parent's FTMngr, whose Done event marks the
' transfer Completed and reports it to the parent.
Option Strict On
Option Explicit On
Imports SolmeVik
Imports NewMultiFT

<System.Runtime.InteropServices.ComVisible(True)>
<ComClass()>
<System.Runtime.InteropServices.ProgId("IMFileTransfer_NET.IMFileTransfer")>
Public Class IMFileTransfer

#Region "attr"
    ' The id to identify the tunel
    Private iTunelID As String
    ' Destination file path name
    Private iFileName As String
    ' Remote Address
    Private iRemoteIP As String
    ' Size in bytes
    Private iFileSize As Integer
    'Cipher key
    Private iKey() As Byte

    ' in/out
    Private iIncoming As Boolean

    ''' <summary>
    ''' Local file path; set by Init, replaced by Accept, and read by StartSend and StartReceive.
    ''' </summary>
    Private iFilePath As String
    ' parent
    Private iParent As IMApp
    ' from Id
    Private iFromID As Integer
    'status
    Private iStatus As FileTransferStatus

    ''' <summary>
    ''' Together with iFromID, forms the "type:id" key used to find the contact.
    ''' </summary>
    Private iFromType As IMNetworkType


    ''' <summary>
    ''' Stays Nothing until StartSend or StartReceive runs; Progress requires it to be set.
    ''' </summary>
    Private WithEvents FT As CFileTransfer

    Private iTag As Object
    ''' <summary>
    ''' Makes Cancel act at most once.
    ''' </summary>
    Friend bIsCancelled As Boolean
#End Region

#Region "prop"
    ' percentage of transfer 0-100
    Public ReadOnly Property Progress() As Integer
        Get
            Return FT.Progress
        End Get
    End Property


    'The current status of the transfer
    Public Property Status() As FileTransferStatus
        Get
            Return iStatus
        End Get
        Set(ByVal value As FileTransferStatus)
            iStatus = value
        End Set
    End Property


    Public Property Tag() As Object
        Get
            Return iTag
        End Get
        Set(ByVal Value As Object)
            iTag = Value
        End Set
    End Property

    Public ReadOnly Property ParentApp() As IMApp
        Get
            Return iParent
        End Get
    End Property

    Public ReadOnly Property ParentContact() As IMContact
        Get
            ' Contacts are keyed by network and FromID. AllContacts is checked first and search
            ' results are the fallback.
            If iParent.AllContacts.iContactsById.ContainsKey(iFromType & ":" & iFromID) Then
                Return iParent.AllContacts.iContactsById(iFromType & ":" & iFromID)
            Else
                Return iParent.SearchResultContacts.iContactsById(iFromType & ":" & iFromID)
            End If

        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return iFileName
        End Get
    End Property

    Public ReadOnly Property FileSize() As Integer
        Get
            Return iFileSize
        End Get
    End Property

#End Region

#Region "Internal props & methods"
    ' The id to identify the tunel
    Friend ReadOnly Property TunelID() As String
        Get
            Return iTunelID
        End Get
    End Property
    'Cipher key
    Friend ReadOnly Property Key() As Byte()
        Get
            ' Returns a copy, so callers cannot change the stored key.
            Return CType(iKey.Clone, Byte())
        End Get
    End Property
    ' Remote Address
    Friend ReadOnly Property RemoteIP() As String
        Get
            Return iRemoteIP
        End Get
    End Property

    ' in/out
    Public ReadOnly Property Incoming() As Boolean
        Get
            Return iIncoming
        End Get
    End Property


    ''' <summary>
    ''' Same value as TunelID; Cancel sends it as the tunnel identifier.
    ''' </summary>
    Public ReadOnly Property id() As String
        Get
            Return iTunelID
        End Get
    End Property

    Friend Sub GetContactIdAndType(ByRef tp As IMNetworkType, ByRef id As Integer)
        tp = iFromType
        id = iFromID
    End Sub

    Friend Sub SetApp(ByRef newapp As IMApp)
        iParent = newapp
    End Sub

    Friend Sub Init(ByRef Parent As IMApp, ByRef FromID As Integer, ByRef FileName As String, ByRef FileSize As Integer, ByRef TunelID As String, ByRef Key() As Byte, ByRef RemoteIP As String, ByRef Incoming As Boolean, Optional ByRef filePath As String = "", Optional ByRef objType As IMNetworkType = IMNetworkType.IMNetworkTypePrivate)
        iParent = Parent
        iFromID = FromID
        iFileName = FileName
        iFileSize = FileSize
        iTunelID = TunelID
        ' The key is cloned so that later changes to the caller's array do not affect this
        ' transfer.
        iKey = CType(Key.Clone, Byte())
        iRemoteIP = RemoteIP
        iIncoming = Incoming
        iFilePath = filePath
        iStatus = FileTransferStatus.FileTransferStatusRequested
        iFromType = objType
    End Sub

    ''' <summary>
    ''' Records the remote address given at send time; the port defaults to 9213.
    ''' </summary>
    Friend Sub StartSend(ByRef RemoteIP As String, Optional ByRef destPort As Short = 9213)
        iRemoteIP = RemoteIP
        FT = iParent.FTMngr.SendFile(iFilePath, iRemoteIP, destPort, iTunelID, CType(iKey, System.Array))
    End Sub

    Friend Sub StartReceive(Optional ByRef destPort As Short = 9213)
        ' Receives into iFilePath, so Accept must set the path before this runs.
        FT = iParent.FTMngr.RcvFile(iFilePath, iFileSize, iRemoteIP, destPort, iTunelID, CType(iKey, System.Array))
    End Sub

#End Region

#Region "Public Methods"
    Public Sub Deny()
        ' A 101-byte scratch buffer, trimmed after writing to the bytes the tunnel ID actually
        ' used.
        Dim msg() As Byte = New Byte(100) {}
        Dim ms As New PacketUtil(msg)

        ms.addString(iTunelID)

        ReDim Preserve msg(ms.getCursor() - 1)

        iStatus = FileTransferStatus.FileTransferStatusDenied

        ' Message code 2 tells the contact that the request was denied.
        iParent.SendMsgVariant(iFromID, "SecureFileTransfer", 2, msg, False)
    End Sub

    ''' <summary>
    ''' Order: the path and Accepted status are set, receiving starts, and only then is code 3 with
    ''' the tunnel ID and first local IP sent, so the receiver is ready first.
    ''' </summary>
    Public Sub Accept(ByVal filePath As String)
        Dim msg() As Byte = New Byte(100) {}
        iFilePath = filePath
        Dim ms As New PacketUtil(msg)
        ms.addString(iTunelID)
        ms.addString(AuxUtils.IP2String(AuxUtils.LocalIP(0)))
        ReDim Preserve msg(ms.getCursor() - 1)
        iStatus = FileTransferStatus.FileTransferStatusAccepted
        StartReceive()
        iParent.SendMsgVariant(iFromID, "SecureFileTransfer", 3, msg, False)

    End Sub

    ''' <summary>
    ''' Errors from the completion report are traced with the parent's cRef and are not passed back
    ''' to the event source.
    ''' </summary>
    Private Sub FT_Done() Handles FT.Done
        Try
            iStatus = FileTransferStatus.FileTransferStatusCompleted
            iParent.RaiseFileTransferCompleted(iParent.AllContacts.GetContact(iFromID, iFromType), Me)
        Catch ex As Exception
            Types.NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} {1}", iParent.cRef.ToString(), ex)
        End Try
    End Sub

    ''' <summary>
    ''' A transfer that is not running is denied first, so the contact gets code 2 and then code 4;
    ''' a running one is cancelled through FT before code 4 is sent.
    ''' </summary>
    Public Sub Cancel()
        If bIsCancelled Then Return
        bIsCancelled = True
        If FT IsNot Nothing Then
            FT.Cancel()
        Else
            Deny()
        End If
        Dim msg() As Byte = New Byte(100) {}
        Dim ms As New PacketUtil(msg)
        ms.addString(Me.id)

        ReDim Preserve msg(ms.getCursor() - 1)

        iParent.SendMsgVariant(iFromID, "SecureFileTransfer", 4, msg, False)
    End Sub

#End Region
End Class

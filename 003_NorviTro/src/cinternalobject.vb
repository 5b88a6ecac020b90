' Gives an add-on, through a COM-visible object, access to internal functions of its IMApp.
' Through it the add-on registers the command numbers it handles, sends raw commands, internal
' messages and SDK data, reads settings and server values, and submits an MMS. SetParent has to
' run before any member that touches Parent, and passing Nothing drops the command list. Outgoing
' payloads are built as byte arrays, either with PacketUtil writing into an oversized buffer
' trimmed to its cursor, or by joining two memory streams. They are then handed to Parent or its
' server object.
Imports System.Runtime.InteropServices
Imports SolmeVik
Imports System.Timers
Imports System.IO
Imports System.Drawing

<ProgId("cInternalObject_NET.cInternalObject")> Public Class cInternalObject
    ''' <summary>
    ''' Registered command numbers, checked by IsInternal. Duplicates are kept, and Remove takes out
    ''' one occurrence, so a number registered twice stays internal until it is unregistered twice.
    ''' </summary>
    Private cCmds As List(Of Short)
    Private Parent As IMApp
    Private WithEvents tmrInternal As Timer
    Private internalMode As Integer
    Private nCount As Integer
    Private nCts As Integer
    Private nCtc As Integer
    Private nGrp As Integer
    Private imcInAll As IMITContact
    Friend Sub SetParent(ByRef app As IMApp)
        Parent = app
        ' Detaching with Nothing also drops the command list, and stops and releases the timer if
        ' one exists.
        If app Is Nothing Then
            cCmds = Nothing
            If Not tmrInternal Is Nothing Then
                tmrInternal.Enabled = False
                tmrInternal = Nothing
                imcInAll = Nothing
            End If
        End If
    End Sub
    Public Sub New()
        MyBase.New()
        ' The list exists from construction, so handlers can be registered before SetParent.
        cCmds = New List(Of Short)
    End Sub

    Public Function IsInternal(ByRef cmd As Short) As Boolean
        IsInternal = cCmds.Contains(cmd)
    End Function

    Public WriteOnly Property Serial() As String
        Set(ByVal Value As String)
            ' The value is stored first and the initialised flag is set afterwards.
            Parent.Serial2 = Value
            Parent.SerialInicializado = True
        End Set
    End Property

    Public Function LLA() As String
        LLA = Parent.GetServer.claSes4()
    End Function

    Public Sub RegisterCommandHandler(ByRef cmd As Short)
        cCmds.Add(cmd)
    End Sub

    Public Sub SendCommand(ByRef cmd As Short, ByRef Params() As Byte)
        Parent.CmdSend(cmd, Params, -1)
    End Sub
    ''' <summary>
    ''' Builds a complete HTTP POST in memory, with the headers in message and the body in
    ''' MensajeSOAP. They are kept apart because Content-Length needs the body's byte count, known
    ''' only once the body is written. The body is multipart/related: a SOAP submit envelope, then a
    ''' multipart/mixed part holding the text and an optional JPEG. The mixed part's Content-ID
    ''' matches the envelope's Content href. The joined bytes go to CmdSend as command 1801.
    ''' </summary>
    Public Sub SendMMS(ByVal [from] As String, ByVal recipient As String, ByVal isPhone As Boolean, ByVal subject As String, ByVal body As String, ByVal img As Image)
        'Contruyendo el cuerpo gigantesco del SOAP 
        Dim message = New MemoryStream()
        ' UTF8Encoding built without arguments writes no byte order mark, so each stream starts
        ' with its text.
        Dim utf8 As New System.Text.UTF8Encoding()
        Dim writer As New StreamWriter(message, utf8)
        'CABEZAL:
        writer.Write("POST /mm7/jp1=123 HTTP/1.1" & vbCrLf)
        writer.Write("Host: " & "mms.example" & vbCrLf)
        writer.Write("Connection: close" & vbCrLf)
        Dim boundry As String = "NextPart_45454512332_fdasdfablabla"
        ' This header ends without a CRLF. The next write starts with one, which puts SOAPAction
        ' on its own line.
        writer.Write("Content-Type: multipart/related; boundary=""" + boundry + """; type=text/xml; start=""</jp-200102/mm7-submit>""")
        writer.Write(vbCrLf & "SOAPAction: " & vbCrLf)
        'CUERPO:
        'il mandamos el soap
        Dim MensajeSOAP As New MemoryStream()
        Dim WriterSOAP As New StreamWriter(MensajeSOAP, utf8)
        ' The body opens with a CRLF and then the first delimiter, "--" plus the boundary.
        WriterSOAP.Write(vbCrLf + "--" + boundry + vbCrLf)
        WriterSOAP.Write("Content-Type:text/xml; charset=""utf-8""" & vbCrLf)
        WriterSOAP.Write("Content-ID: </jp-200102/mm7-submit>" & vbCrLf)
        WriterSOAP.Write(vbCrLf)
        WriterSOAP.Write("<?xml version=""1.0"" ?>" & vbCrLf)
        WriterSOAP.Write("<env:Envelope xmlns:env=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf)
        WriterSOAP.Write("<env:Header>" & vbCrLf)
        WriterSOAP.Write("<mm7:TransactionID xmlns:mm7=""http://www.3gpp.org/ftp/Specs/archive/23_series/23.140/schema/REL-5-MM7-1-3"" env:mustUnderstand=""1"">" & vbCrLf)
        WriterSOAP.Write("vas00001-sub" & vbCrLf)
        WriterSOAP.Write("</mm7:TransactionID>" & vbCrLf)
        WriterSOAP.Write("</env:Header>" & vbCrLf)
        WriterSOAP.Write("<env:Body>" & vbCrLf)
        WriterSOAP.Write("<SubmitReq xmlns=""http://www.3gpp.org/ftp/Specs/archive/23_series/23.140/schema/REL-5-MM7-1-3"">" & vbCrLf)
        WriterSOAP.Write("<MM7Version>5.6.0</MM7Version>" + vbCrLf)
        WriterSOAP.Write("<SenderIdentification>" & vbCrLf)
        WriterSOAP.Write("<VASPID>YOUR_VASPID</VASPID>" & vbCrLf)
        WriterSOAP.Write("<VASID>News</VASID>" & vbCrLf)
        WriterSOAP.Write("</SenderIdentification>" & vbCrLf)
        WriterSOAP.Write("<Recipients>" & vbCrLf)
        WriterSOAP.Write("<To>" & vbCrLf)
        If (isPhone) Then
            ' Recipient and subject are escaped so characters such as < and & cannot break the
            ' XML. The body text later goes into a text/plain part, not the XML.
            WriterSOAP.Write("<Number>" & System.Security.SecurityElement.Escape(recipient) & "</Number>" & vbCrLf)
        Else
            WriterSOAP.Write("<email>" & System.Security.SecurityElement.Escape(recipient) & "</email>" & vbCrLf)
        End If
        WriterSOAP.Write("</To>" & vbCrLf)
        WriterSOAP.Write("</Recipients>" & vbCrLf)
        WriterSOAP.Write("<MessageClass>Informational</MessageClass>" & vbCrLf)
        WriterSOAP.Write("<DeliveryReport>true</DeliveryReport>" & vbCrLf)
        WriterSOAP.Write("<Priority> Normal </Priority>" & vbCrLf)
        WriterSOAP.Write("<Subject>" & System.Security.SecurityElement.Escape(subject) & "</Subject>" & vbCrLf)
        WriterSOAP.Write("<ChargedParty>Sender</ChargedParty>" & vbCrLf)
        WriterSOAP.Write("<DistributionIndicator>true</DistributionIndicator>" & vbCrLf)
        WriterSOAP.Write("<Content href=""cid:jpPics-01020fdas@pruebaMMS"" allowAdaptations=""true""/>" & vbCrLf)
        WriterSOAP.Write("</SubmitReq>" & vbCrLf)
        WriterSOAP.Write("</env:Body>" & vbCrLf)
        WriterSOAP.Write("</env:Envelope>" & vbCrLf)
        'Primer parte, el Soap
        WriterSOAP.Write(vbCrLf + "--" + boundry + vbCrLf)
        Dim boundry2 As String = "StoryParts-74526-8432-2002-77645"
        ' A second boundary separates the parts nested inside this multipart/mixed part.
        WriterSOAP.Write("Content-Type: multipart/mixed; boundary=""" + boundry2 + """" + vbCrLf)
        'Segunda Parte del Mjs, tal cual dice el estandard multipart/related, y la primera parte el SOAP envelope..
        WriterSOAP.Write("Content-ID:<jpPics-01020fdas@pruebaMMS>" & vbCrLf)
        WriterSOAP.Write(vbCrLf)
        WriterSOAP.Write("--" + boundry2 + vbCrLf)
        WriterSOAP.Write("Content-Type: text/plain; charset=""us-ascii""" & vbCrLf)
        WriterSOAP.Write(vbCrLf)
        WriterSOAP.Write(body & vbCrLf)
        WriterSOAP.Write(vbCrLf)
        Dim scale As Double
        Dim maxSize As Integer
        ' A JPEG over 10240 bytes is replaced by thumbnails at half, a quarter, an eighth and so
        ' on of the original size until one encodes strictly under 10240 bytes. For example,
        ' 800x600 tries 400x300, then 200x150. Rejected thumbnails are disposed, and the original
        ' image is not.
        If (img Is Nothing = False) Then
            scale = 0.5
            maxSize = 10 * 1024  ' 10 Kbytes
            Dim aux As MemoryStream = New MemoryStream()

            img.Save(aux, System.Drawing.Imaging.ImageFormat.Jpeg)
            If (aux.Length > maxSize) Then
                Dim newImg As Image = Nothing
                While (True)
                    newImg = img.GetThumbnailImage(CInt(img.Width * scale), CInt(img.Height * scale), Nothing, System.IntPtr.Zero)
                    Dim aux2 As MemoryStream = New MemoryStream()
                    newImg.Save(aux2, System.Drawing.Imaging.ImageFormat.Jpeg)
                    If (aux2.Length < maxSize) Then
                        Exit While
                    End If
                    newImg.Dispose()
                    scale *= 0.5 '50% menos cada vez
                End While
                ' img now points at the fitting thumbnail, which Image2String encodes again as
                ' JPEG.
                img = newImg
            End If
            WriterSOAP.Write(vbCrLf + "--" + boundry2 + vbCrLf)
            WriterSOAP.Write("Content-Type: image/jpg" + vbCrLf)
            WriterSOAP.Write("Content-ID:<nombreImagen.jpg>" + vbCrLf)
            WriterSOAP.Write("Content-Transfer-Encoding: base64" & vbCrLf)
            WriterSOAP.Write(vbCrLf)
            ' The whole base64 text is written as a single line.
            WriterSOAP.Write(Image2String(img) + vbCrLf)
            WriterSOAP.Write(vbCrLf)
        End If

        ' The inner boundary is closed before the outer one, because the mixed part sits inside
        ' the related part.
        WriterSOAP.Write(vbCrLf + "--" + boundry2 + "--" & vbCrLf)
        WriterSOAP.Write(vbCrLf + "--" + boundry + "--" & vbCrLf)
        ' Flushing pushes all buffered text into MensajeSOAP, so its Length is the full body size
        ' used for Content-Length.
        WriterSOAP.Flush()

        writer.Write("Content-Length: " + CStr(MensajeSOAP.Length) & vbCrLf)
        writer.Write(vbCrLf)

        writer.Flush()
        Dim resultado As Byte()
        ' GetBuffer can return a longer array than the data, so only Length bytes are copied from
        ' each stream, with the headers first.
        ReDim resultado(CInt(message.Length + MensajeSOAP.Length) - 1)
        Buffer.BlockCopy(message.GetBuffer(), 0, resultado, 0, CInt(message.Length))
        Buffer.BlockCopy(MensajeSOAP.GetBuffer(), 0, resultado, CInt(message.Length), CInt(MensajeSOAP.Length))
        Parent.CmdSend(1801, resultado, -1)
    End Sub 'SendMMS
    Private Function Image2String(ByVal img As Image) As String
        'Image es un WinFrm, o .. otro Imagedll
        Dim ms As New MemoryStream
        img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        Image2String = Convert.ToBase64String(ms.ToArray)
    End Function
    Public Function GetInternalId(ByRef contact As IMContact) As Integer
        ' Hashes the bare username, with no network prefix.
        GetInternalId = AddCrc32(contact.Username, -1)
    End Function

    Public Sub SetLangId(ByRef lId As Integer)
        Parent.SetLid(lId)
    End Sub

    Public Sub UnregisterCommandHandler(ByRef cmd As Short)
        ' Removes one occurrence, and an unregistered number is ignored.
        cCmds.Remove(cmd)
    End Sub

    Public Function AddInternalSetting(ByVal Name As String, ByVal Value As Object) As IMSetting
        AddInternalSetting = Parent.Settings.AddInternal(Name, Value)
    End Function

    ''' <summary>
    ''' Packet layout: TID as a long, then &amp;H425 with store-and-forward or &amp;H424 without,
    ''' then the username, then ba. ba2 is sized to hold exactly these, so getCursor fills it.
    ''' </summary>
    Public Sub SendMessageInternal(ByRef Username As String, ByRef ba() As Byte, Optional ByRef bStoreAndForward As Boolean = False)
        ' VB array bounds are inclusive, so ba2 has 7 + Len(Username) + ba.Length elements. For
        ' example, a 5-character name and 10 bytes give 22.
        Dim ba2(6 + Len(Username) + ba.Length) As Byte
        Dim p As New PacketUtil(ba2)

        p.addLong(Parent.GetTID)
        If bStoreAndForward Then
            p.addInt(&H425)
        Else
            p.addInt(&H424)
        End If
        p.addString(Username)
        p.addBA(ba)
        ' Trims the array to exactly the bytes PacketUtil wrote.
        ReDim Preserve ba2(p.getCursor - 1)

        Parent.GetServer.sendPacket(ba2)
    End Sub
    Public Sub SendDataInternal(ByVal Username As String, ByVal Name As String, Optional ByRef Data As Object = Nothing, Optional ByVal Store As Boolean = False)
        ' Without a connection this raises with the error the application records, and nothing is
        ' sent.
        If Not Parent.isConnected Then
            Parent.ErrorNotConnected()
            Err.Raise(Parent.LastError, , Parent.LastErrorMsg)
        Else
            ' Fixed 10501-byte buffer, so Name plus the encoded Data has to fit in it before
            ' trimming.
            Dim buffer(10500) As Byte
            Dim packet As New PacketUtil(buffer)

            packet.addString(Name)
            packet.addVariant(Data)
            ReDim Preserve buffer(packet.getCursor - 1)

            ' Sent under the "SDK" tag, with Store passed through.
            Parent.SendMsgVariant2(Username, "SDK", 1, buffer, Store)
        End If
    End Sub

    Public Sub GetSettingData(ByRef s As IMSetting, ByRef Data() As Byte)
        ' Clone gives the caller a separate array, so writing into Data leaves the returned array
        ' unchanged.
        Data = s.GetData().Clone
    End Sub

    Private Sub tmrInternal_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrInternal.Elapsed
        ' Disabling inside the handler makes the timer fire once per enabling.
        tmrInternal.Enabled = False
    End Sub
    Private Sub SetNetPath(ByVal szPath As String)
        Parent.SetNetDLLPath(szPath)
    End Sub
    Public ReadOnly Property WebAddress() As String
        Get
            WebAddress = Parent.WebSer
        End Get
    End Property
    Public WriteOnly Property ForceSmsEnabled() As Boolean
        Set(ByVal Value As Boolean)
            ' Only True changes the policy, and False leaves the current SMS policy as it is.
            If (Value) Then
                Parent.SMSnetwPolicy = PublicNetworkAccountPolicy.FullAccess
            End If
        End Set

    End Property
End Class

#Region " Option Statements "

Option Explicit On

#End Region

#Region " Imports "

Imports System.Drawing
Imports SolmeVik

#End Region

''' <summary>
''' This is the COM-visible profile of the signed-in user. It holds the name, e-mail and
''' passwords, and it reads and writes the public network accounts kept in the parent's
''' settings.
''' </summary>
<ComClass()> _
<System.Runtime.InteropServices.ProgId("IMUserProfile_NET.IMUserProfile")> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class IMUserProfile

#Region " Miembros "

    Private iParent As IMApp
    Private iLastName As String
    Private iEmail As String
    Private iUsername As String
    Private iNickName As String
    Private iFirstName As String
    Private iID As Integer
    Friend iRequireAuth As Boolean
    Friend iHideMail As Byte
    Friend iShowOnline As Byte
    Private iPwd As String
    Private iNewPwd As String
    Private mStatusText As String
    Friend dispPicType As DisplayPictureType

#End Region

#Region " Propiedades "
    ''' <summary>
    ''' Obtiene el objeto Conference que hace referencia a la app (El objeto IMApp)
    ''' </summary>
    ''' <remarks>
    ''' Esta propiedad puede ser de ayuda para pasar el objeto conference a funciones que pueden requerir este objeto
    ''' </remarks>
    Public ReadOnly Property ParentApp() As IMApp
        Get
            Return Me.iParent
        End Get
    End Property
    ''' <summary>
    ''' Establece el objeto Conference al que hace referencia el objeto UserProfile (Parent App)
    ''' </summary>
    ''' <value>Asigna un objeto IMApp al objeto UserProfile</value>
    Friend WriteOnly Property Parent() As IMApp
        Set(ByVal value As IMApp)
            Me.iParent = value
        End Set
    End Property
    ''' <summary>
    ''' Función que devuelve el nombre de Usuario (Login Name) de la sesión que originó el evento
    ''' </summary>
    Public ReadOnly Property Username() As String
        Get
            Return Me.iUsername
        End Get
    End Property
    ''' <summary>
    ''' Función para asignar el nombre de Usuario (Login Name) que originó el evento
    ''' </summary>
    Friend Sub SetUsername(ByVal szUsername As String)
        Me.iUsername = szUsername
    End Sub
    ''' <summary>
    ''' Función que devuelve el valor de la colección de IMs y Conferencias abiertas perteneciente a la sesión que originó el evento
    ''' </summary>
    Public ReadOnly Property id() As Integer
        Get
            Return Me.iID
        End Get
    End Property
    ''' <summary>
    ''' Función que asigna el valor de la colección de IMs y Conferencias abiertas perteneciente a la sesión que originó el evento
    ''' </summary>
    ''' <param name="piID">El número que hará referencia a la sesión de IM o Conferencia que originó el evento</param>
    Friend Sub SetID(ByVal piID As Integer)
        Me.iID = piID
    End Sub

    ''' <summary>
    ''' This truncates and stores the status text only locally. Unlike the StatusText setter, it
    ''' neither writes the STATUSMS setting nor sends a status.
    ''' </summary>
    Friend Sub SetStatusTextLocal(ByVal strMessage As String)
        strMessage = Left(strMessage, 130)
        mStatusText = strMessage
    End Sub

    ''' <summary>
    ''' Función para obtener u Establecer el nombre de pila del usuario conectado
    ''' </summary>
    Public Property FirstName() As String
        Get
            Return Me.iFirstName
        End Get
        Set(ByVal value As String)
            Me.iFirstName = value
        End Set
    End Property
    ''' <summary>
    ''' Función para obtener u Establecer el Apellido del usuario conectado
    ''' </summary>
    Public Property LastName() As String
        Get
            Return Me.iLastName
        End Get
        Set(ByVal value As String)
            Me.iLastName = value
        End Set
    End Property
    ''' <summary>
    ''' Función que devuelve el correo electrónico del usuario
    ''' </summary>
    Public Property Email() As String
        Get
            Return Me.iEmail
        End Get
        Set(ByVal value As String)
            Me.iEmail = value
        End Set
    End Property
    ''' <summary>
    ''' Función para obtener o establecer (Actualizar) la contraseña del usuario
    ''' </summary>
    Public Property Password() As String
        Get
            Return Me.iNewPwd
        End Get
        Set(ByVal value As String)
            ' An empty password is rejected. ErrorInvalidCall must run before Err.Raise,
            ' because the raise uses the parent's LastError and LastErrorMsg.
            If Len(value) < 1 Then
                Me.iParent.ErrorInvalidCall()
                Err.Raise(Me.iParent.LastError, , Me.iParent.LastErrorMsg)
            Else
                Me.iNewPwd = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Función que asigna la Contraseña actual del usuario
    ''' </summary>
    Friend WriteOnly Property OldPwd() As String
        Set(ByVal value As String)
            ' This also resets the new password, so Password reads back the current one until
            ' it is changed.
            Me.iPwd = value
            Me.iNewPwd = Me.iPwd
        End Set
    End Property

    Public Property StatusText() As String
        Get
            Return mStatusText
        End Get
        Set(ByVal strMessage As String)
            Dim Buffer(600) As Byte
            Dim PGU As PacketUtil

            ' Status text is limited to 130 characters. The truncated text is stored under
            ' STATUSMS and then sent with the current status, so the setting and the server
            ' get the same text.
            strMessage = Left(strMessage, 130)
            mStatusText = strMessage

            PGU = New PacketUtil(Buffer)
            PGU.addString(strMessage)

            ' Buffer starts with 601 bytes and is cut to the bytes actually written. Example:
            ' a cursor of 12 leaves a 12-byte array.
            ReDim Preserve Buffer(PGU.getCursor - 1)

            If iParent.Settings.Exists("STATUSMS") Then
                iParent.Settings("STATUSMS").Value = Buffer
            Else
                iParent.Settings.AddInternal("STATUSMS", Buffer)
            End If


            iParent.pSetStatus(iParent.getMyStatus(), strMessage)

        End Set
    End Property

    Public Property MSNDisplayName() As String
        Get
            Return iParent.GetMsnDisplayName()
        End Get
        Set(ByVal value As String)
            ' The display name is cut to 130 characters before it is passed on.
            iParent.SetMsnDisplayName(Left(value, 130))
        End Set
    End Property

    Public Property RequireAuthorization() As Boolean

        Get
            Return Me.iRequireAuth
        End Get

        Set(ByVal value As Boolean)
            Me.iRequireAuth = value
            ' Setting this property sends the whole profile immediately, including the names,
            ' e-mail and passwords held at that moment.
            Me.Save()
        End Set

    End Property

#End Region

#Region " Métodos Públicos "

#Region " Obtener Información de la Red "

    ''' <summary>
    ''' This returns the settings key prefix for a network. Any type not listed, such as SMS,
    ''' gives an empty string.
    ''' </summary>
    Friend Function GetNam(ByRef NetworkType As IMNetworkType) As String
        Dim szNAM As String

        szNAM = ""
        If NetworkType = IMNetworkType.IMNetworkTypeAOLICQ Then
            szNAM = "AOL"
        ElseIf NetworkType = IMNetworkType.IMNetworkTypeMSN Then
            szNAM = "MSN"
        ElseIf NetworkType = IMNetworkType.IMNetworkTypeYHO Then
            szNAM = "YHO"
        ElseIf NetworkType = IMNetworkType.IMNetworkTypeJabber Then
            szNAM = "JAB"
        End If
        GetNam = szNAM
    End Function
    ''' <summary>
    ''' Función que indica si es necesario requerir autorización para agregar un nuevo contacto
    ''' </summary>
    ''' <param name="NetworkType">El tipo de Red congtrolada por el método</param>
    ''' <returns>Devuelve 'True' si es necesario requerir autorización para agregar un nuevo contacto y 'False' en caso contrario</returns>
    Friend Function GetAuth(ByRef NetworkType As IMNetworkType) As Boolean
        Dim szUsername As String, szPassword As String
        Dim bEnabled As Boolean, bAuth As Boolean

        If NetworkType = IMNetworkType.IMNetworkTypePrivate Then Return iRequireAuth
        szUsername = ""
        szPassword = ""
        Me.GetPublicNetworkAccount(NetworkType, szUsername, szPassword, bEnabled, bAuth)
        GetAuth = bAuth
    End Function
    ''' <summary>
    ''' Función que indica si que una determinada red está habilitada
    ''' </summary>
    ''' <param name="NetworkType">La red que se evaluará (Habilitada o no)</param>
    ''' <returns>La función devuelve 'True' en el caso que se encuentre Habilitada y 'False' en el caso que no esté Habilitada</returns>
    Friend Function GetEnabled(ByRef NetworkType As IMNetworkType) As Boolean
        Dim szUsername As String, szPassword As String
        Dim bEnabled As Boolean, bAuth As Boolean

        szUsername = ""
        szPassword = ""
        Me.GetPublicNetworkAccount(NetworkType, szUsername, szPassword, bEnabled, bAuth)
        GetEnabled = bEnabled
    End Function

    Friend Function IsDifferent(ByRef NetworkType As IMNetworkType, ByRef szUsername As String, ByRef szPassword As String, _
                              ByRef bEnabled As Boolean) As Boolean
        Dim szU As String, szP As String
        Dim bA As Boolean, bE As Boolean

        szU = ""
        szP = ""
        Me.GetPublicNetworkAccount(NetworkType, szU, szP, bE, bA)

        ' Fields are compared in the order enabled, username, password. The username is
        ' compared ignoring letter case, the password exactly, so a password that differs only
        ' in case counts as a change.
        If bE <> bEnabled Then
            IsDifferent = True
        ElseIf LCase(szU) <> LCase(szUsername) Then
            IsDifferent = True
        ElseIf szP <> szPassword Then
            IsDifferent = True
        Else
            IsDifferent = False
        End If
    End Function

#Region " Insertar Cuenta de Red "
    ''' <summary>
    ''' Función para asignar una cuenta a ua red específica
    ''' </summary>
    ''' <param name="NetworkType">El nombre de la red a la que se le aigna una cuenta y contraseña</param>
    ''' <param name="szUsername">El nombre de acceso o Contraseña a la red</param>
    ''' <param name="szPassword">La contraseña de acceso a la red</param>
    ''' <param name="bEnabled">Valor que establece si el usuario está Habilitado o Deshabilitado en la red</param>
    ''' <param name="RequireAuthorization">Indica que el sistema tiene que requerir autorización para agregar un nuevo Contacto. Esta opción solo sirve en redes tipo MSN o YahooMessenger</param>
    ''' <remarks>
    ''' Esta función utiliza el parámetro RequireAuthorization para indicar si se tiene que solicitar autorización para agregar un nuevo Contacto a la lista de contactos.
    ''' <para>Este comportamiento es controlado generalmente por el servidor de la red en la que se ha logeado.</para>
    ''' <para>Funcionará correctamente en redes MSN o Yahoo Messenger por su naturaleza de autorización</para>
    ''' <para>Esta función no la cumplen las redes tipo Jabber porque dependiendo del Servidor, es posible que no requiera autorización para trabajar</para>
    ''' </remarks>
    Public Sub SetPublicNetworkAccount(ByVal NetworkType As IMNetworkType, ByVal szUsername As String, ByVal szPassword As String, _
                                       ByVal bEnabled As Boolean, Optional ByVal RequireAuthorization As Boolean = False)
        Dim Buffer() As Byte, PacketBuffer As PacketUtil
        Dim enabledFlag() As Byte
        Dim szNAM As String

        szUsername = szUsername.ToLower

        ' The policy check comes first, so nothing is disconnected or written unless the
        ' policy for this network is FullAccess.
        If Me.iParent.iConnectedPolicy.PublicNetwork(NetworkType) <> PublicNetworkAccountPolicy.FullAccess Then
            Me.iParent.ErrorNetworkPolicy()
            Err.Raise(Me.iParent.LastError, , Me.iParent.LastErrorMsg)
            Exit Sub
        End If

        ReDim Buffer(600)
        If Not Me.iParent.Unconnected Then
            ' While connected, All and Private are rejected because they do not name a single
            ' public network.
            If NetworkType = IMNetworkType.IMNetworkTypeAll Or NetworkType = IMNetworkType.IMNetworkTypePrivate Then
                Me.iParent.ErrorInvalidCall()
                Err.Raise(Me.iParent.LastError, , Me.iParent.LastErrorMsg)
                Exit Sub
            End If
        End If

        szNAM = GetNam(NetworkType)

        ' This runs before the new account overwrites the stored one, because IsDifferent
        ' compares against what is stored now. If the enabled flag, username or password
        ' changed and the network is not offline, it is disconnected first.
        If IsDifferent(NetworkType, szUsername, szPassword, bEnabled) Then
            If Me.iParent.GetStatus(NetworkType) <> IMUserStatus.IMUserStatusOffline Then
                Me.iParent.PublicNetworkDisconnect(NetworkType)
            End If
        End If

        PacketBuffer = New PacketUtil(Buffer)

        Select Case NetworkType
            Case IMNetworkType.IMNetworkTypeAOLICQ, IMNetworkType.IMNetworkTypeYHO
                If szUsername.Contains("@") Then
                    szUsername = szUsername.Substring(0, szUsername.IndexOf("@"))
                End If
            Case IMNetworkType.IMNetworkTypeMSN
                If Not szUsername.Contains("@") Then
                    szUsername += "@hotmail.com"
                End If
            Case IMNetworkType.IMNetworkTypeJabber
                If Not szUsername.Contains("@") Then
                    szUsername += "@gmail.com"
                End If
        End Select

        PacketBuffer.addString(szUsername)
        PacketBuffer.addString(szPassword)
        ' The authorization flag is stored inverted: 0 means authorization is required and 1
        ' means it is not. GetAuthorizationValue reads it back as required only when it equals
        ' 0.
        If RequireAuthorization Then
            PacketBuffer.addLong(0)
        Else
            PacketBuffer.addLong(1)
        End If

        ReDim Preserve Buffer(PacketBuffer.getCursor - 1)

        ' The account is stored under the network prefix. The enabled flag is stored as a
        ' single byte (1 or 0) under the prefix followed by "Enabled".
        Me.iParent.Settings.AddInternal(szNAM, Buffer)

        ReDim enabledFlag(0)
        If bEnabled Then
            enabledFlag(0) = 1
        Else
            enabledFlag(0) = 0
        End If

        Me.iParent.Settings.AddInternal(szNAM & "Enabled", enabledFlag)
    End Sub
#End Region

#Region " Obtener Cuenta de Red "
    ''' <summary>
    ''' Obtiene la cuenta y la contraseña de una Red específica para un usuario logeado o no
    ''' </summary>
    ''' <param name="NetworkType">El nombre de la red de la que se van a extraer los valores</param>
    ''' <param name="szUsername">Obtiene el valor de Username registrado para la red</param>
    ''' <param name="szPassword">Obtiene el valor de Password Registrado para la red</param>
    ''' <param name="bEnabled">Indica si el nombre de usuario para la red está habilitada o Deshabilitada</param>
    ''' <param name="RequireAuthorization">Indica si es necesario pedir autorización para agregar un nuevo contacto en la lista de contactos</param>
    ''' <returns>'True' si la red está disponible 'False' si no lo está</returns>
    Public Function GetPublicNetworkAccount(ByVal NetworkType As IMNetworkType, ByRef szUsername As String, ByRef szPassword As String, _
                           ByRef bEnabled As Boolean, ByRef RequireAuthorization As Boolean) As Boolean
        Dim enabledByte As Byte, Buffer(100) As Byte, hasAccount As Boolean
        Dim setting As IMSetting
        Dim strUsername As String

        If NetworkType = IMNetworkType.IMNetworkTypeAll Or NetworkType = IMNetworkType.IMNetworkTypePrivate Then
            Me.iParent.ErrorInvalidCall()
            Err.Raise(Me.iParent.LastError, , Me.iParent.LastErrorMsg)
            Exit Function
        End If

        Dim network As String = GetNam(NetworkType)
        setting = Me.iParent.Settings.Item(network)

        ' When no account is stored, this returns False and leaves every ByRef argument
        ' unchanged, so callers see whatever they passed in.
        If setting Is Nothing Then
            Return False
        Else
            hasAccount = True
        End If

        Dim pValue As Object = setting.Value

        Dim PDU As PacketUtil
        PDU = New PacketUtil(CType(pValue, Byte()))

        strUsername = PDU.getString()

        ' What is returned depends on the connected policy. FullAccess gives username and
        ' password, and FixedAccount gives the username with an empty password. Any other
        ' policy blanks both, even though the account is stored.
        If Me.iParent.iConnectedPolicy.PublicNetwork(NetworkType) = PublicNetworkAccountPolicy.FullAccess Or _
     Me.iParent.iConnectedPolicy.PublicNetwork(NetworkType) = PublicNetworkAccountPolicy.FixedAccount Then
            szUsername = strUsername
            If Me.iParent.iConnectedPolicy.PublicNetwork(NetworkType) <> PublicNetworkAccountPolicy.FixedAccount Then
                szPassword = PDU.getString()
            Else
                szPassword = ""
            End If
        Else
            szUsername = ""
            szPassword = ""
        End If

        RequireAuthorization = GetAuthorizationValue(NetworkType)

        Dim settingEnabled As IMSetting = Me.iParent.Settings.Item(network & "ENABL")

        If settingEnabled Is Nothing Then
            bEnabled = False
        Else
            PDU = New PacketUtil(CType(settingEnabled.Value, Byte()))
            enabledByte = PDU.getByte

            ' A stored byte of 0 or 48 reads as disabled, and any other byte reads as enabled.
            ' When no enabled setting exists, the network is reported as disabled.
            If enabledByte = 0 Then
                bEnabled = False
            ElseIf enabledByte = 48 Then
                bEnabled = False
            Else
                bEnabled = True
            End If
        End If

        Return hasAccount
    End Function
#End Region
#Region " Quitar Cuenta de Red "
    ''' <summary>
    ''' Función que quita un nombre de Usuario (Login Name) y contraseña registrado para una red específica
    ''' </summary>
    ''' <param name="NetworkType">El nombre de la red que se asoció con un nombre de usuario y contraseña</param>
    ''' <returns>Devuelve 'True' si se quitó el nombre de usuario y contraseña de la red, o 'False' si no se realizó la tarea</returns>
    Public Function RemovePublicNetworkAccount(ByRef NetworkType As IMNetworkType) As Boolean
        Dim szNAM As String

        If NetworkType = IMNetworkType.IMNetworkTypeAll Or NetworkType = IMNetworkType.IMNetworkTypePrivate Then
            Me.iParent.ErrorInvalidCall()
            Err.Raise(Me.iParent.LastError, , Me.iParent.LastErrorMsg)
            Exit Function
        End If

        szNAM = ""
        If NetworkType = IMNetworkType.IMNetworkTypeAOLICQ Then
            szNAM = "AOL"
        ElseIf NetworkType = IMNetworkType.IMNetworkTypeMSN Then
            szNAM = "MSN"
        ElseIf NetworkType = IMNetworkType.IMNetworkTypeYHO Then
            szNAM = "YHO"
        ElseIf NetworkType = IMNetworkType.IMNetworkTypeJabber Then
            szNAM = "JAB"
        End If

        RemovePublicNetworkAccount = Me.iParent.Settings.Exists(szNAM)
        Me.iParent.Settings.Remove(szNAM)
        Me.iParent.Settings.Remove(szNAM & "ENABL")

    End Function
#End Region

#End Region

#End Region

#Region " Métodos Privados "

    ''' <summary>
    ''' Función que envía los valores del Perfil de usuario
    ''' </summary>
    Public Sub Save()
        ' The field order and types are fixed; the receiver reads them in this sequence. Names
        ' are trimmed, "|" is replaced by "-", and names are cut to 30 characters and e-mail
        ' to 60. Both the current and the new password are sent.
        Dim buf(1000) As Byte, PGU As PacketUtil


        PGU = New PacketUtil(buf)

        PGU.addString(Left(Replace(Trim(Me.iFirstName), "|", "-"), 30))
        PGU.addString(Left(Replace(Trim(Me.iLastName), "|", "-"), 30))
        PGU.addString("")
        PGU.addDate(CDate("1/1/1980"))
        PGU.addString("masculino")
        PGU.addInt(215)
        PGU.addString(Left(Replace(Trim(Me.iEmail), "|", "-"), 60))
        PGU.addString(Me.iPwd)
        PGU.addString(Me.iNewPwd)
        PGU.addInt(IIf(Me.iRequireAuth, 1, 0))
        PGU.addByte(Me.iHideMail)
        PGU.addByte(Me.iShowOnline)
        PGU.addString("")
        PGU.addString("")

        ReDim Preserve buf(PGU.getCursor - 1)

        ' The whole profile is sent with command 1222 on every Save.
        Me.iParent.CmdSend(CHANGEPROFILE, buf, -1)
    End Sub

    Friend Sub SetAuth(ByRef reqAuth As Short)
        If reqAuth = 0 Then
            Me.iRequireAuth = False
        Else
            Me.iRequireAuth = True
        End If
    End Sub

    Friend Function GetAuthorizationValue(network As IMNetworkType) As Boolean
        Dim nam As String = GetNam(network)
        Dim setting As IMSetting = Me.iParent.Settings.Item(nam)
        Dim bytes As Byte() = CType(setting.Value, Byte())

        Dim pdu As New PacketUtil(bytes)
        pdu.getString()
        pdu.getString()

        ' Two strings are skipped first, then the flag is read only when at least four bytes
        ' remain after the cursor. Example: a 20-byte value with the cursor at 16 passes (16 <
        ' 17) and reads bytes 16 to 19. A shorter value returns False. The network's setting
        ' must exist, because its Value is read without a check; GetPublicNetworkAccount only
        ' calls this after confirming it.
        If (pdu.getCursor < (bytes.Length - 3)) Then
            Dim authorization As Integer = pdu.getLong()
            Return (authorization = 0)
        Else
            Return False
        End If
    End Function

    Private Function ResizeBitmap(ByVal b As Bitmap, ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Dim _Result As Bitmap = New Bitmap(Width, Height)
        Dim _Graphic As Graphics = Graphics.FromImage(_Result)
        _Graphic.DrawImage(b, 0, 0, Width, Height)
        Return _Result
    End Function

    Private Function Resize(ByVal img As Image) As Image
        Dim ImageHeight As Integer
        Dim ImageWidth As Integer

        ' The shorter side is scaled to 96 and the longer side keeps the aspect ratio.
        ' Example: 200x100 becomes 192x96.
        If img.Width > img.Height Then
            ImageHeight = 96
            ImageWidth = CInt(96 * img.Width / img.Height)

        Else
            ImageWidth = 96
            ImageHeight = CInt((96 * img.Height / img.Width))

        End If

        Dim NewImage As Image = img.GetThumbnailImage(ImageWidth, ImageHeight, Nothing, Nothing)
        Return NewImage

    End Function

    Private Function Crop(ByVal imgPhoto As Image, ByVal Width As Integer, ByVal Height As Integer, ByVal Anchor As AnchorPosition) As Image
        Dim sourceWidth As Integer = imgPhoto.Width
        Dim sourceHeight As Integer = imgPhoto.Height
        Dim sourceX As Integer = 0
        Dim sourceY As Integer = 0
        Dim destX As Integer = 0
        Dim destY As Integer = 0

        Dim nPercent As Single = 0
        Dim nPercentW As Single = 0
        Dim nPercentH As Single = 0

        nPercentW = (Width / CSng(sourceWidth))
        nPercentH = (Height / CSng(sourceHeight))

        ' The larger of the two scale ratios is used, so the scaled image covers the whole
        ' target and the overflow is cut off. Example: 192x96 into 96x96 gives ratios 0.5 and
        ' 1. The image is drawn 192 wide at destX -48, which cuts 48 pixels from each side.
        If nPercentH >= nPercentW Then
            nPercent = nPercentH
            Select Case Anchor
                Case AnchorPosition.Left
                    destX = 0
                Case AnchorPosition.Right
                    destX = Width - CInt(sourceWidth * nPercent)
                Case Else
                    destX = CInt(((Width - (sourceWidth * nPercent)) / 2))
            End Select
        Else
            nPercent = nPercentW
            Select Case Anchor
                Case AnchorPosition.Top
                    destY = 0
                Case AnchorPosition.Bottom
                    destY = Height - CInt(sourceHeight * nPercent)
                Case Else
                    destY = CInt(((Height - (sourceHeight * nPercent)) / 2))
            End Select
        End If


        Dim destWidth As Integer = CInt((sourceWidth * nPercent))
        Dim destHeight As Integer = CInt((sourceHeight * nPercent))


        Dim bmPhoto As New Bitmap(Width, Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        ' A thumbnail made by Mono's GDI+ has no resolution (0), which SetResolution refuses.
        If imgPhoto.HorizontalResolution > 0 Then bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)


        Dim grPhoto As Graphics = Graphics.FromImage(bmPhoto)
        grPhoto.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        grPhoto.DrawImage(imgPhoto, New Rectangle(destX, destY, destWidth, destHeight), New Rectangle(sourceX, sourceY, sourceWidth, sourceHeight), GraphicsUnit.Pixel)

        grPhoto.Dispose()

        Return bmPhoto
    End Function

    Public Sub SetDisplayPicture(ByVal PictureType As DisplayPictureType, ByVal PicturePath As String)

        Select Case PictureType
            Case DisplayPictureType.Photo
                Me.dispPicType = NorviTro.DisplayPictureType.Photo

                Dim requestString As New System.Text.StringBuilder()
                requestString.Append("http://")
                requestString.Append(Me.iParent.WebSer)
                requestString.Append("/displaypic")
                requestString.Append("/upload.aspx?ID=")
                requestString.Append(Me.iID)
                requestString.Append("&LLA=")
                requestString.Append(Me.iParent.GetServer().claSes4)

                Dim req As System.Net.HttpWebRequest = CType(System.Net.HttpWebRequest.Create(requestString.ToString()), System.Net.HttpWebRequest)
                req.Method = "POST"

                Dim os As System.IO.Stream = req.GetRequestStream()

                Dim picture As Image = New System.Drawing.Bitmap(PicturePath)

                ' Only pictures larger than 96 in either dimension are scaled and cropped to
                ' 96x96. Smaller pictures are uploaded at their own size, re-encoded as JPEG.
                If picture.Width > 96 Or picture.Height > 96 Then
                    Dim resized As Image = Resize(picture)
                    picture.Dispose()
                    picture = Crop(resized, 96, 96, AnchorPosition.Center)
                    resized.Dispose()
                End If

                ' The picture is written to the request stream, and the stream is closed
                ' before BeginGetResponse. The response is then handled on a callback, so this
                ' method returns without waiting for the upload result.
                picture.Save(os, System.Drawing.Imaging.ImageFormat.Jpeg)
                picture.Dispose()
                os.Dispose()

                req.BeginGetResponse(New AsyncCallback(AddressOf FinPostearImagen), req)

                Dim StorageBuffer(0) As Byte
                StorageBuffer(0) = 1

                ' DPIC is set to 1 as soon as the upload is started, whether or not the upload
                ' succeeds.
                If Not iParent.iSettings.Exists("DPIC") Then
                    iParent.iSettings.AddInternal("DPIC", StorageBuffer)
                Else
                    iParent.iSettings.Item("DPIC").Value = StorageBuffer
                End If

                ' Each branch re-sends the current status and status text after changing the
                ' picture type. The Webcam branch does not change DPIC.
                Me.iParent.pSetStatus(Me.iParent.iStatus, Me.StatusText)
            Case DisplayPictureType.Webcam
                Me.dispPicType = NorviTro.DisplayPictureType.Webcam

                Me.iParent.pSetStatus(Me.iParent.iStatus, Me.StatusText)
            Case DisplayPictureType.None
                Me.dispPicType = NorviTro.DisplayPictureType.None

                Dim StorageBuffer(0) As Byte
                StorageBuffer(0) = 0

                If Not iParent.iSettings.Exists("DPIC") Then
                    iParent.iSettings.AddInternal("DPIC", StorageBuffer)
                Else
                    iParent.iSettings.Item("DPIC").Value = StorageBuffer
                End If

                Me.iParent.pSetStatus(Me.iParent.iStatus, Me.StatusText)
        End Select
    End Sub

    ''' <summary>
    ''' The response is only closed, and its content is not read. An HTTP error or a network
    ''' failure is logged here, since nothing above this pool-thread callback could catch it.
    ''' </summary>
    Private Sub FinPostearImagen(ByVal asynchronousResult As IAsyncResult)
        Dim request As System.Net.HttpWebRequest = CType(asynchronousResult.AsyncState, System.Net.HttpWebRequest)
        Try
            Dim response As System.Net.HttpWebResponse = CType(request.EndGetResponse(asynchronousResult), System.Net.HttpWebResponse)
            response.Close()
        Catch ex As System.Net.WebException
            If Not ex.Response Is Nothing Then ex.Response.Close()
            NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "{0}", ex)
        End Try
    End Sub

    Public ReadOnly Property DisplayPictureType() As DisplayPictureType
        Get
            Return Me.dispPicType
        End Get
    End Property

    ''' <summary>
    ''' This returns Nothing for None. Photo gives a JPEG path named by the user ID on the web
    ''' server, and Webcam gives an RTMP stream named by the user ID.
    ''' </summary>
    Public ReadOnly Property DisplayPicture() As String
        Get
            Select Case Me.dispPicType
                Case NorviTro.DisplayPictureType.None
                    Return Nothing
                Case NorviTro.DisplayPictureType.Photo
                    Return "http://" & Me.iParent.WebSer & "/displaypic/pics/" & Me.iID & ".jpg"
                Case NorviTro.DisplayPictureType.Webcam
                    Return "rtmp://" & Me.iParent.WebSer & "/ITPublishedStreams/" & Me.iID
            End Select
        End Get
    End Property
#End Region

#Region " Clases Anidadas "

    Private Enum AnchorPosition
        Top = 0
        Center = 1
        Bottom = 2
        Left = 3
        Right = 4
    End Enum

#End Region

End Class

''' <summary>
''' This gives the signed-in user's policy: access per public network, and the chat features
''' enabled by the FUNC setting.
''' </summary>
Public Class IMUserPolicy

#Region " Miembros "

    Private mParent As IMApp

#End Region

#Region " Constructor "

    Friend Sub New(ByVal parent As IMApp)
        Me.mParent = parent
    End Sub

#End Region

#Region " Propiedades Públicas "

    ''' <summary>
    ''' Private and any type not listed match no Case, so the result is the zero value of
    ''' PublicNetworkAccountPolicy. Only All throws.
    ''' </summary>
    Public Function PublicNetwork(ByVal [Network] As IMNetworkType) As PublicNetworkAccountPolicy
        Select Case [Network]
            Case IMNetworkType.IMNetworkTypeAOLICQ
                Return Me.mParent.AOLnetwPolicy
            Case IMNetworkType.IMNetworkTypeJabber
                Return Me.mParent.JABnetwPolicy
            Case IMNetworkType.IMNetworkTypeMSN
                Return Me.mParent.MSNnetwPolicy
            Case IMNetworkType.IMNetworkTypeSMS
                Return Me.mParent.SMSnetwPolicy
            Case IMNetworkType.IMNetworkTypeYHO
                Return Me.mParent.YHOnetwPolicy
            Case IMNetworkType.IMNetworkTypeAll
                Throw New InvalidOperationException("There is not a policy for " & IMNetworkType.IMNetworkTypeAll.ToString())
        End Select
    End Function

    Public ReadOnly Property VoiceChat() As Boolean
        Get
            Dim settings As IMSetting = Me.mParent.Settings("FUNC")
            Dim bytes As Byte() = CType(settings.Value, Byte())
            Dim pdu As New PacketUtil(bytes)

            ' Capabilities come from the first long of the FUNC setting, and each property
            ' tests one bit: 4 multi-person, 64 voice, 128 send file, 256 video. The setting
            ' is parsed again on every read.
            Dim capabilities As Integer = pdu.getLong()
            Return ((capabilities And 64) > 0)
        End Get
    End Property

    Public ReadOnly Property VideoChat() As Boolean
        Get
            Dim settings As IMSetting = Me.mParent.Settings("FUNC")
            Dim bytes As Byte() = CType(settings.Value, Byte())
            Dim pdu As New PacketUtil(bytes)

            Dim capabilities As Integer = pdu.getLong()
            Return ((capabilities And 256) > 0)
        End Get
    End Property

    Public ReadOnly Property MultiPersonChat() As Boolean
        Get
            Dim settings As IMSetting = Me.mParent.Settings("FUNC")
            Dim bytes As Byte() = CType(settings.Value, Byte())
            Dim pdu As New PacketUtil(bytes)

            Dim capabilities As Integer = pdu.getLong()
            Return ((capabilities And 4) > 0)
        End Get
    End Property

    Public ReadOnly Property SendFile() As Boolean
        Get
            Dim settings As IMSetting = Me.mParent.Settings("FUNC")
            Dim bytes As Byte() = CType(settings.Value, Byte())
            Dim pdu As New PacketUtil(bytes)

            Dim capabilities As Integer = pdu.getLong()
            Return ((capabilities And 128) > 0)
        End Get
    End Property


#End Region

End Class

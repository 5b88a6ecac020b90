' Builds chat identifiers and the web addresses for voice, video and multi-user chat. Every name
' put into an address first goes through ValidateUsernameForChat, which turns anything other than
' ASCII letters and digits into underscores. NuevoChat mints two ids and a room name by appending
' random non-negative numbers to cleaned names, and the URL builders fill these into query strings
' for the voice/video server or into the VCRPath template.
Option Strict On
Option Explicit On
Imports System.Text
Module AudioVideoStuff

#Region "  URL´s  "
    ''' <summary>
    ''' GenerarMultiChatUrl appends this to the web server host, then replaces each #...# token.
    ''' </summary>
    Private Const VCRPath As String = "/ITMultiNetworkChat/MultiNetworkChat.aspx?ChatRoomId=#chatroomid#&userName=#username#&m=#mode#"
#End Region

    ''' <summary>
    ''' Example: "9a b" becomes "9a_b" and then "_9a_b", while "john.doe" becomes "John_doe". An
    ''' empty name comes back empty. Because the argument is ByRef, the caller's variable also
    ''' receives the underscored text.
    ''' </summary>
    Public Function ValidateUsernameForChat(ByRef Username As String) As String
        Dim cleaned As String = ""
        cleaned = ReemplazarCaracteresInvalidos(Username)
        If IsNumeric(Left(cleaned, 1)) = True Then
            cleaned = "_" & cleaned
        Else
            cleaned = UCase(Left(cleaned, 1)) & Mid(cleaned, 2)
        End If
        ValidateUsernameForChat = cleaned
    End Function

    Private Function ReemplazarCaracteresInvalidos(ByRef Username As String) As String
        Dim UsernameDepurado As String = ""
        Dim iK As Integer

        Dim UnCaracter As String
        ' Each branch swaps exactly one character for "_", so the length never changes and the
        ' loop bound, read once, stays correct.
        For iK = 1 To Len(Username)
            UnCaracter = Mid(Username, iK, 1)
            If ((IsNumeric(UnCaracter) = False And _
            EsMayuscula(UnCaracter) = False) And _
            EsMinuscula(UnCaracter) = False) Then
                If iK = 1 Then
                    Username = "_" & Mid(Username, 2)
                ElseIf iK = Len(Username) Then
                    Username = Mid(Username, 1, Len(Username) - 1) & "_"
                Else
                    Username = Left(Username, iK - 1) & "_" & Mid(Username, iK + 1)
                End If
            End If
        Next
        ReemplazarCaracteresInvalidos = Username
    End Function

    Private Function EsMayuscula(ByRef Letra As String) As Boolean
        ' Codes 65–90 are ASCII A–Z, and EsMinuscula uses 97–122 for a–z.
        If Asc(Letra) >= 65 And Asc(Letra) <= 90 Then
            EsMayuscula = True
        Else
            EsMayuscula = False
        End If
    End Function

    Private Function EsMinuscula(ByRef Letra As String) As Boolean
        If Asc(Letra) >= 97 And Asc(Letra) <= 122 Then
            EsMinuscula = True
        Else
            EsMinuscula = False
        End If
    End Function

    ''' <summary>
    ''' Results return through the ByRef parameters, and the room is
    ''' "&lt;MyChatId&gt;_&lt;HisChatId&gt;", e.g. "Me123_You456". Both ids already start with "_"
    ''' or a capital, so the last validation leaves the room name unchanged.
    ''' </summary>
    Public Sub NuevoChat(ByVal myUsername As String, ByVal Username As String, ByRef MyChatId As String, ByRef HisChatId As String, ByRef roomName As String)
        MyChatId = ValidateUsernameForChat(myUsername) & SiguienteAleatorio()
        HisChatId = ValidateUsernameForChat(Username) & SiguienteAleatorio()
        roomName = ValidateUsernameForChat(MyChatId & "_" & HisChatId)
    End Sub

    Private Function SiguienteAleatorio() As Integer
        Dim bytes(3) As Byte
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        rng.GetBytes(bytes)
        rng.Dispose()
        ' Masking the sign bit keeps the value in 0 to 2147483647, so no "-" lands in an id.
        Return System.BitConverter.ToInt32(bytes, 0) And &H7FFFFFFF
    End Function

    Public Function GenerarVoiceChatUrl(ByRef app As IMApp, ByRef MyChatId As String, ByRef HisChatId As String, ByVal MyName As String, ByVal HisName As String, ByRef roomName As String, Optional ByRef IncludeColors As Boolean = False) As String
        Dim lang As Short = 1
        Dim Ntwrk As String
        Ntwrk = app.GetNtwrk
        ' The query matches GenerarVideoChatUrl except for the ac.html page. lang is always 1.
        GenerarVoiceChatUrl = "http://" & app.VoiceVideoServer & "/vc/ac.html?mid=" & ValidateUsernameForChat(MyChatId) & "&hid=" & ValidateUsernameForChat(HisChatId) & "&r=" & ValidateUsernameForChat(roomName) & "&SN=" & Ntwrk & "&lang=" & lang
    End Function

    Friend Function GenerarMultiChatUrl(ByVal mIM As IMApp, ByVal username As String, ByVal roomID As Integer) As String
        Dim mode As Integer
        ' Video takes precedence: a policy allowing both gives 100, voice only gives 200, and
        ' neither gives 300.
        If mIM.iConnectedPolicy.VideoChat Then
            mode = 100
        ElseIf mIM.iConnectedPolicy.VoiceChat Then
            mode = 200
        Else
            mode = 300
        End If

        Dim url As New System.Text.StringBuilder
        If Not mIM.WebSer.Contains("://") Then
            url.Append("http://")
        End If
        url.Append(mIM.WebSer)
        url.Append(VCRPath)
        url.Replace("#chatroomid#", roomID.ToString)
        url.Replace("#username#", ValidateUsernameForChat(username))
        url.Replace("#mode#", mode.ToString)
        Return url.ToString
    End Function

    Public Function GenerarVideoChatUrl(ByRef app As IMApp, ByRef MyChatId As String, ByRef HisChatId As String, ByVal MyName As String, ByVal HisName As String, ByRef roomName As String, Optional ByRef IncludeColors As Boolean = False) As String
        Dim lang As Short = 1
        Dim Ntwrk As String
        Ntwrk = app.GetNtwrk

        Dim Url As String = "http://" & app.VoiceVideoServer & "/vc/vc.html?mid=" & ValidateUsernameForChat(MyChatId) & "&hid=" & ValidateUsernameForChat(HisChatId) & "&r=" & ValidateUsernameForChat(roomName) & "&SN=" & Ntwrk & "&lang=" & lang


        If IncludeColors = True Then
        End If

        GenerarVideoChatUrl = Url
    End Function

End Module

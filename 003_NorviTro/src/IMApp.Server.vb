Imports SolmeVik

Partial Class IMApp
    Private lastTime As Integer
    Private bAllowFlood As Boolean
    Private bAllowInternalObject As Boolean
    Private sCacheDirectory As String

    ''' <summary>
    ''' Every server packet is [id Long][command Short][parameters]: the id is the other party the
    ''' command is about (0 for the server itself).
    ''' </summary>
    Private Sub Server_PacketReceived(ByVal Packet() As Byte) Handles Server.evPacketReceived
    End Sub
End Class

Partial Module Types
    ''' <summary>The manager's answer [authorized byte][usernames], read while FUNC asks for it.</summary>
    Public Const MANAGERAUTHR As Short = 2230

    Public ReadOnly NorviTroTraceSource As New TraceSource("NorviTroTraceSource")

    ''' <summary>
    ''' Text going to a public network that reads HTML: the characters that would be taken as
    ''' markup are escaped and line breaks become &lt;br&gt;.
    ''' </summary>
    Public Function LimpiarHTML2Send(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        Return Replace(System.Net.WebUtility.HtmlEncode(Replace(msg, vbCrLf, vbLf)), vbLf, "<br>")
    End Function

    ''' <summary>
    ''' Text received from a public network as HTML: line breaks are kept, every other tag is
    ''' dropped and entities are decoded.
    ''' </summary>
    Public Function LimpiarHTMLReceived(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        msg = System.Text.RegularExpressions.Regex.Replace(msg, "<br\s*/?>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        msg = System.Text.RegularExpressions.Regex.Replace(msg, "<[^>]*>", "")
        Return System.Net.WebUtility.HtmlDecode(msg)
    End Function

    Public Function GetTickCount() As Integer
        Return Environment.TickCount
    End Function

    ''' <summary>
    ''' The same name always gives the same id: the CRC32 that contact ids are made of.
    ''' </summary>
    Public Function GetUniqueId(ByVal name As String, ByVal seed As Integer) As Integer
        Return CRC32.AddCrc32(name, seed)
    End Function

    ''' <summary>
    ''' The one IMContact wrapper of a contact: the one already in its app's AllContacts, or a
    ''' new one for a contact that is not there yet.
    ''' </summary>
    Friend Function ConvertContact(ByVal imci As _IMContactInterface) As IMContact
        Dim imc As IMContact = imci.GetIMC
        If imc Is Nothing Then
            imc = New IMContact
            imc.SetContact(imci)
        End If
        Return imc
    End Function
End Module

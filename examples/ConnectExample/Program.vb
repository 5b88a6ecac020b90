Imports NorviTro

''' <summary>
''' mono ConnectExample.exe KEY USER PASSWORD [SERVER]
''' Creates IMApp, points it at the chat server (the stand-in on 127.0.0.1 by default), sets the
''' product key, prints the events IMApp raises and connects. A key that the licence check
''' refuses is printed as IMApp raises it.
''' </summary>
Module Program
    Private WithEvents App As New IMApp

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("Usage: ConnectExample.exe KEY USER PASSWORD [SERVER]")
            Return 2
        End If
        Try
            App.ServerAddress = If(args.Length > 3, args(3), "127.0.0.1")
            App.Key = args(0)
            App.Connect(args(1), args(2))
        Catch ex As Exception
            Console.WriteLine("IMApp raised: {0} ({1})", ex.Message, CType(Err.Number, IMErrorCode))
            Return 1
        End Try
        Console.WriteLine("Connecting; press Enter to quit.")
        Console.ReadLine()
        Return 0
    End Function

    Private Sub App_Connected() Handles App.Connected
        Console.WriteLine("Connected as {0}", App.ConnectedUserProfile.Username)
    End Sub

    Private Sub App_ConnectionFailed(ByVal Reason As IMErrorCode, ByVal Description As String) Handles App.ConnectionFailed
        Console.WriteLine("ConnectionFailed: {0} {1}", Reason, Description)
    End Sub

    Private Sub App_ConnectionLost(ByVal Reason As IMErrorCode) Handles App.ConnectionLost
        Console.WriteLine("ConnectionLost: {0}", Reason)
    End Sub

    Private Sub App_ContactListCompleted() Handles App.ContactListCompleted
        Console.WriteLine("ContactListCompleted: {0} contacts", App.MyContacts.Count)
    End Sub

    Private Sub App_MessageReceived(ByVal contact As IMContact, ByVal Message As String, ByVal SentOffline As Boolean, ByVal SentDate As DateTime) Handles App.MessageReceived
        Console.WriteLine("{0}: {1}", contact.Username, Message)
    End Sub
End Module

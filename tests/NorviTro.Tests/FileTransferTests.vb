Imports System.IO
Imports Xunit

''' <summary>A file from ann to bob through the SecureFileTransfer messages and the NewMultiFT stand-in.</summary>
Public Class FileTransferTests
    Implements IDisposable
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Function MakeFile(ByVal size As Integer) As String
        Dim path As String = IO.Path.Combine(folder, size & ".bin")
        Dim bytes(size - 1) As Byte
        Call New Random(size).NextBytes(bytes)
        File.WriteAllBytes(path, bytes)
        Return path
    End Function

    <Fact>
    Public Sub AnAcceptedFileArrivesWholeAndBothSidesComplete()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            Dim source As String = MakeFile(300000)
            Dim sent As IMFileTransfer = chat.Friends(ann, bob).SendFile(source)
            Dim request = bob.WaitFor("FileTransferRequestReceived")
            Dim incoming = CType(request(1), IMFileTransfer)
            Assert.Equal("ann", CType(request(0), IMContact).Username)
            Assert.Equal(Path.GetFileName(source), incoming.FileName)
            Assert.Equal(300000, incoming.FileSize)
            Assert.Same(incoming, bob.App.AllFileTransfers(incoming.id))
            Dim target As String = source & ".received"
            incoming.Accept(target)
            ann.WaitFor("FileTransferRequestAccepted")
            ann.WaitFor("FileTransferCompleted")
            bob.WaitFor("FileTransferCompleted")
            Assert.Equal(100, sent.Progress)
            Assert.Equal(100, incoming.Progress)
            Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(target))
        End Using
    End Sub

    <Fact>
    Public Sub ADeniedFileTellsTheSender()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            chat.Friends(ann, bob).SendFile(MakeFile(1000))
            CType(bob.WaitFor("FileTransferRequestReceived")(1), IMFileTransfer).Deny()
            Assert.Equal(FileTransferStatus.FileTransferStatusDenied, CType(ann.WaitFor("FileTransferRequestDenied")(1), IMFileTransfer).Status)
        End Using
    End Sub

    <Fact>
    Public Sub ACancelBeforeOrDuringTheTransferReachesTheOtherSideWithoutCompletion()
        Using chat As New Chat
            Dim ann As Client = Nothing, bob As Client = Nothing
            Dim toBob = chat.Friends(ann, bob)
            toBob.SendFile(MakeFile(1000)).Cancel()
            bob.WaitFor("FileTransferCanceled")
            Dim big As String = MakeFile(20000000)
            Dim sent As IMFileTransfer = toBob.SendFile(big)
            CType(bob.WaitFor("FileTransferRequestReceived", 2)(1), IMFileTransfer).Accept(big & ".received")
            ann.WaitFor("FileTransferRequestAccepted")
            Chat.Until(Function() sent.Progress > 0, "the transfer to start")
            sent.Cancel()
            bob.WaitFor("FileTransferCanceled", 2)
            Threading.Thread.Sleep(500)
            Assert.Empty(bob.Seen("FileTransferCompleted"))
            Assert.Empty(ann.Seen("FileTransferCompleted"))
        End Using
    End Sub
End Class

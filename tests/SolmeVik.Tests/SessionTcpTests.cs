using System;
using System.Threading;
using ChatServer;
using SolmeVik;
using Xunit;

namespace SolmeVik.Tests
{
    /// <summary>
    /// TESecurity over TCP (C2SConnection) against the ChatServer stand-in on a free loopback port.
    /// </summary>
    public class SessionTcpTests
    {
        [Fact]
        public void Login_Ok_RaisesEvLoginOkWithServerValues()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("ok");
                int id = ts.Server.AddUser(user, "secret");
                var c = new SessionClient(TESecurity.ConnectionMode.TCP);

                c.Connect(ts.Server, user, "secret");

                Assert.True(c.LoginOk.WaitOne(SessionClient.Wait), "no evLoginOk");
                Assert.Equal(id, c.UserId);
                Assert.Equal(ts.Server.WebServer, c.WebServer);
                Assert.Equal(AuxUtils.String2IP("127.0.0.1"), c.LocalIP);
                Assert.True(ts.Server.IsOnline(id));

                // Each login makes its own keys, so another session in this process has another key.
                string user2 = TestServer.NewUser("ok");
                ts.Server.AddUser(user2, "pw");
                var c2 = ts.Connected(TESecurity.ConnectionMode.TCP, user2);
                Assert.NotEqual(c.Tes.claSes4(), c2.Tes.claSes4());
                c2.Tes.PostLogout();
                c.Tes.PostLogout();
            }
        }

        [Fact]
        public void Login_WrongPassword_RaisesEvLoginCmdWithRefusalCode()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("bad");
                int id = ts.Server.AddUser(user, "secret");
                var c = new SessionClient(TESecurity.ConnectionMode.TCP);

                c.Connect(ts.Server, user, "wrong");

                Assert.True(c.LoginCmd.WaitOne(SessionClient.Wait), "no evLoginCmd");
                Assert.Equal(11, c.LoginCmdPacket[0]);
                Assert.NotEqual("", new PacketUtil(c.LoginCmdPacket).getString(1));
                Assert.False(c.LoginOk.WaitOne(0));
                Assert.False(ts.Server.IsOnline(id));
            }
        }

        /// <summary>Login kind 1, as IMApp.RegisterAndConnect sends it, creates the user.</summary>
        [Fact]
        public void Register_CreatesUserAndLogsIn()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("reg");
                var c = new SessionClient(TESecurity.ConnectionMode.TCP);

                c.Login(ts.Server, user, "pw", SessionClient.RegData(1, "Ana", "Gil", user, "Masculino", "a@example.com"));

                Assert.True(c.LoginOk.WaitOne(SessionClient.Wait), "no evLoginOk");
                Assert.Equal(ts.Server.GetUserId(user), c.UserId);
                Assert.NotEqual(0, c.UserId);
                c.Tes.PostLogout();
            }
        }

        /// <summary>Login kind 2, as IMApp.ForgotPassword sends it, is answered with code 10.</summary>
        [Fact]
        public void ForgotPassword_AnswersCode10()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("fgt");
                ts.Server.AddUser(user, "pw");
                var c = new SessionClient(TESecurity.ConnectionMode.TCP);

                c.Login(ts.Server, user, "", SessionClient.RegData(2, "TESTSERIAL"));

                Assert.True(c.LoginCmd.WaitOne(SessionClient.Wait), "no evLoginCmd");
                Assert.Equal(10, c.LoginCmdPacket[0]);
            }
        }

        [Fact]
        public void Packets_GoBothWays()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("pk");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);

                for (int i = 0; i < 3; i++)
                {
                    byte[] up = Server.MakePayload(id, 1040, new byte[] { 7, 0, 0, 0, (byte)i, 0 });
                    c.Tes.sendPacket(up);
                    var got = ts.NextReceived(SessionClient.Wait);
                    Assert.NotNull(got);
                    Assert.Equal(id, got.Item1);
                    Assert.Equal(up, got.Item2);

                    byte[] down = Server.MakePayload(0, 2040, new byte[] { (byte)i, 1, 2, 3, 4, 5, 6, 7, 8 });
                    Assert.True(ts.Server.Send(id, down));
                    Assert.Equal(down, c.NextPacket(SessionClient.Wait));
                }
                c.Tes.PostLogout();
            }
        }

        /// <summary>
        /// TESecurity drops a packet whose sequence number isn't the expected one and, as it is
        /// longer than 8 bytes, shuts the connection down (shutDown(true)).
        /// </summary>
        [Fact]
        public void PacketOutOfSequence_IsDroppedAndConnectionClosed()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("seq");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);

                Assert.True(ts.Server.SendOutOfSequence(id, Server.MakePayload(0, 2040, new byte[] { 1, 2, 3 })));

                Assert.True(TestServer.WaitFor(() => !ts.Server.IsOnline(id), SessionClient.Wait), "client kept the connection");
                Assert.Null(c.NextPacket(TimeSpan.FromMilliseconds(500)));
                Assert.False(c.Lost.WaitOne(0));
                c.Tes.PostLogout();
            }
        }

        [Fact]
        public void PostLogout_EndsSession()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("out");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);

                c.Tes.PostLogout();

                Assert.True(TestServer.WaitFor(() => !ts.Server.IsOnline(id), SessionClient.Wait), "server still sees the user online");
                c.Tes.sendPacket(Server.MakePayload(id, 1040, new byte[] { 1 }));
                Assert.Null(ts.NextReceived(TimeSpan.FromMilliseconds(500)));
                Assert.False(c.Lost.WaitOne(0));
            }
        }
    }

    /// <summary>
    /// C2SConnection waits 15 s before its one reconnect, so these take that long; each sits in
    /// its own class so xunit runs them side by side.
    /// </summary>
    public class SessionReconnectTests
    {
        [Fact]
        public void ServerDrop_OneReconnect_SendsQueuedPackets()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("rc");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);

                Assert.True(ts.Server.Drop(id));
                // Give the client time to see the close and start queueing.
                Thread.Sleep(500);
                byte[] up = Server.MakePayload(id, 1040, new byte[] { 9, 9 });
                c.Tes.sendPacket(up);
                byte[] down = Server.MakePayload(0, 2040, new byte[] { 8, 8 });
                Assert.True(ts.Server.Send(id, down));

                var got = ts.NextReceived(TimeSpan.FromSeconds(25));
                Assert.NotNull(got);
                Assert.Equal(up, got.Item2);
                Assert.Equal(down, c.NextPacket(SessionClient.Wait));
                Assert.True(ts.Server.IsOnline(id));
                Assert.False(c.Lost.WaitOne(0));
                c.Tes.PostLogout();
            }
        }
    }

    public class SessionLogoutDuringReconnectTests
    {
        [Fact]
        public void PostLogoutWhileWaitingToReconnect_NoReconnect()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("lwr");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);
                Assert.True(ts.Server.Drop(id));
                Thread.Sleep(500);

                c.Tes.PostLogout();

                Assert.False(c.LoginFailed.WaitOne(TimeSpan.FromSeconds(20)), "the reconnect ran");
                Assert.False(ts.Server.IsOnline(id));
            }
        }
    }

    public class SessionSecondLossTests
    {
        /// <summary>
        /// A send that fails while the reconnect waits calls shutDown(true) a second time, which
        /// raises evLostConnection: the pending reconnect must not log in again after that.
        /// </summary>
        [Fact]
        public void SecondLossWhileWaitingToReconnect_NoReconnect()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("sl");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);
                Assert.True(ts.Server.Drop(id));
                Thread.Sleep(500);

                c.LoseConnection();

                Assert.True(c.Lost.WaitOne(0), "no evLostConnection");
                Assert.False(c.LoginFailed.WaitOne(TimeSpan.FromSeconds(20)), "the reconnect ran");
                Assert.False(ts.Server.IsOnline(id));
            }
        }
    }

    public class SessionLossSeenBySendTests
    {
        /// <summary>
        /// A send that fails calls shutDown(true) while a receive is still pending on the socket
        /// that it closes: that is the first loss, so the one reconnect resumes the session.
        /// </summary>
        [Fact]
        public void LossSeenBySend_Reconnects()
        {
            using (var ts = new TestServer())
            {
                string user = TestServer.NewUser("ls");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);

                c.LoseConnection();
                byte[] up = Server.MakePayload(id, 1040, new byte[] { 3, 3 });
                c.Tes.sendPacket(up);

                var got = ts.NextReceived(TimeSpan.FromSeconds(25));
                Assert.NotNull(got);
                Assert.Equal(up, got.Item2);
                Assert.False(c.Lost.WaitOne(0), "evLostConnection on the first loss");
                c.Tes.PostLogout();
            }
        }
    }

    public class SessionLostTests
    {
        /// <summary>
        /// The server drops the socket and forgets the session before the client's reconnect
        /// (ReconnectWindow shorter than the 15 s wait): the reconnect is answered without 0x1A,
        /// which C2SConnection takes as the second loss and raises evLostConnection.
        /// </summary>
        [Fact]
        public void DropNotResumed_RaisesEvLostConnection()
        {
            using (var ts = new TestServer())
            {
                ts.Server.ReconnectWindow = TimeSpan.FromSeconds(2);
                string user = TestServer.NewUser("lost");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.TCP, user);

                Assert.True(ts.Server.Drop(id));

                Assert.True(c.Lost.WaitOne(TimeSpan.FromSeconds(25)), "no evLostConnection");
                Assert.False(ts.Server.IsOnline(id));
            }
        }
    }
}

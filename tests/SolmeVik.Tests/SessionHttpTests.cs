using System;
using System.Threading;
using ChatServer;
using SolmeVik;
using Xunit;

namespace SolmeVik.Tests
{
    /// <summary>
    /// TESecurity over HttpConnection, which posts to http://127.0.0.1 (port 80) and polls every
    /// 2 s. The tests of this class run one after another, each with its own server on port 80.
    /// </summary>
    public class SessionHttpTests
    {
        [Fact]
        public void HttpLogin_Ok_RaisesEvLoginOkWithServerValues()
        {
            using (var ts = new TestServer(Server.DefaultHttpPort))
            {
                string user = TestServer.NewUser("hok");
                int id = ts.Server.AddUser(user, "secret");
                var c = new SessionClient(TESecurity.ConnectionMode.HTTP);

                c.Connect(ts.Server, user, "secret");

                Assert.True(c.LoginOk.WaitOne(SessionClient.Wait), "no evLoginOk");
                Assert.Equal(id, c.UserId);
                Assert.Equal(ts.Server.WebServer, c.WebServer);
                Assert.Equal(AuxUtils.String2IP("127.0.0.1"), c.LocalIP);
                Assert.True(ts.Server.IsOnline(id));
                c.Tes.PostLogout();
            }
        }

        [Fact]
        public void HttpPackets_GoBothWaysThroughPolling()
        {
            using (var ts = new TestServer(Server.DefaultHttpPort))
            {
                string user = TestServer.NewUser("hpk");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.HTTP, user);

                // Two packets wait for the first poll, which brings them in one reply of kind 100.
                byte[] down1 = Server.MakePayload(0, 2040, new byte[] { 1, 2, 3 });
                byte[] down2 = Server.MakePayload(0, 2041, new byte[] { 4, 5, 6, 7, 8, 9, 10, 11, 12 });
                Assert.True(ts.Server.Send(id, down1));
                Assert.True(ts.Server.Send(id, down2));
                Assert.Equal(down1, c.NextPacket(SessionClient.Wait));
                Assert.Equal(down2, c.NextPacket(SessionClient.Wait));

                // Sending brings the poll interval back to 2 s; the packet rides the next poll, whose
                // reply (kind 1) carries the server's packet queued meanwhile.
                byte[] up = Server.MakePayload(id, 1040, new byte[] { 5, 6 });
                byte[] down3 = Server.MakePayload(0, 2040, new byte[] { 7 });
                Assert.True(ts.Server.Send(id, down3));
                c.Tes.sendPacket(up);
                var got = ts.NextReceived(SessionClient.Wait);
                Assert.NotNull(got);
                Assert.Equal(id, got.Item1);
                Assert.Equal(up, got.Item2);
                Assert.Equal(down3, c.NextPacket(SessionClient.Wait));

                // Packets queued between two polls may come to more than 5000 bytes.
                for (int i = 0; i < 3; i++)
                    c.Tes.sendPacket(Server.MakePayload(id, 1040, new byte[2000]));
                for (int i = 0; i < 3; i++)
                    Assert.NotNull(ts.NextReceived(SessionClient.Wait));
                c.Tes.PostLogout();
            }
        }

        [Fact]
        public void HttpRefusedLogin_PollsNoMore()
        {
            using (var ts = new TestServer(Server.DefaultHttpPort))
            {
                string user = TestServer.NewUser("hrf");
                ts.Server.AddUser(user, "pw");
                var c = new SessionClient(TESecurity.ConnectionMode.HTTP);
                c.Connect(ts.Server, user, "wrong");
                Assert.True(c.LoginCmd.WaitOne(SessionClient.Wait), "no evLoginCmd");

                // A poll now finds no session and would be answered with reply kind 0.
                Assert.False(c.Lost.WaitOne(TimeSpan.FromSeconds(5)), "still polling");
            }
        }

        [Fact]
        public void HttpPostLogoutInPacketHandler_PollsNoMore()
        {
            using (var ts = new TestServer(Server.DefaultHttpPort))
            {
                string user = TestServer.NewUser("hlo");
                int id = ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.HTTP, user);
                c.Tes.evPacketReceived += p => c.Tes.PostLogout();
                Assert.True(ts.Server.Send(id, Server.MakePayload(0, 2040, new byte[] { 1 })));
                Assert.NotNull(c.NextPacket(SessionClient.Wait));

                Assert.True(ts.Server.Send(id, Server.MakePayload(0, 2040, new byte[] { 2 })));
                Assert.Null(c.NextPacket(TimeSpan.FromSeconds(5)));
            }
        }

        /// <summary>A packet out of sequence shuts the session down; a reply of kind 0 (a session
        /// the server no longer knows, here one replaced by a new login) ends it. Each raises
        /// evLostConnection once and stops the polling.</summary>
        [Fact]
        public void HttpOutOfSequenceOrUnknownSession_RaisesLostOnce()
        {
            using (var ts = new TestServer(Server.DefaultHttpPort))
            {
                string user = TestServer.NewUser("hls");
                int id = ts.Server.AddUser(user, "pw");
                int lost = 0, replacedLost = 0;
                var c = ts.Connected(TESecurity.ConnectionMode.HTTP, user);
                c.Tes.evLostConnection += () => Interlocked.Increment(ref lost);
                Assert.True(ts.Server.SendOutOfSequence(id, Server.MakePayload(0, 2040, new byte[] { 1 })));
                Assert.True(c.Lost.WaitOne(SessionClient.Wait), "no evLostConnection after the shutdown");

                var replaced = ts.Connected(TESecurity.ConnectionMode.HTTP, user);
                replaced.Tes.evLostConnection += () => Interlocked.Increment(ref replacedLost);
                var again = ts.Connected(TESecurity.ConnectionMode.HTTP, user);
                // Sending brings the poll interval back to 2 s.
                replaced.Tes.sendPacket(Server.MakePayload(id, 1040, new byte[] { 1 }));
                Assert.True(replaced.Lost.WaitOne(SessionClient.Wait), "no evLostConnection after reply kind 0");
                Thread.Sleep(5000);
                Assert.Equal(1, lost);
                Assert.Equal(1, replacedLost);
                again.Tes.PostLogout();
            }
        }
    
        /// <summary>A poll answered with an HTTP error ends the session with evLostConnection.</summary>
        [Fact]
        public void HttpErrorStatus_RaisesLost()
        {
            var failing = new FailingServer();
            using (var ts = new TestServer(0, failing))
            {
                string user = TestServer.NewUser("her");
                ts.Server.AddUser(user, "pw");
                var c = ts.Connected(TESecurity.ConnectionMode.HTTP, user);

                failing.Fail = true;
                // Sending brings the poll interval back to 2 s.
                c.Tes.sendPacket(Server.MakePayload(ts.Server.GetUserId(user), 1040, new byte[] { 1 }));

                Assert.True(c.Lost.WaitOne(TimeSpan.FromSeconds(25)), "no evLostConnection");
            }
        }

        private sealed class FailingServer : Server
        {
            public volatile bool Fail;

            public FailingServer() : base(0, DefaultHttpPort) { }

            protected override bool OnWebRequest(System.Net.HttpListenerContext ctx)
            {
                if (Fail)
                {
                    // The request is read whole and posted, so only its response fails.
                    new System.IO.StreamReader(ctx.Request.InputStream).ReadToEnd();
                    Thread.Sleep(500);
                    ctx.Response.StatusCode = 500;
                    ctx.Response.Close();
                }
                return Fail;
            }
        }
    }
}

// Stand-in for the chat server that TESecurity (005_SolmeVik) logs in to; the real one can't be had here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using SolmeVik;

namespace ChatServer {
    /// <summary>
    /// The IMApp command layer on top of Server's sessions, answering as 003_NorviTro's
    /// IMApp.Server.vb reads: accounts with settings, profile and status; a contact list of a root
    /// folder, groups and memberships; relations that wait for the contact's authorization;
    /// messages passed on, or kept for the next login; search; SMS, federated users and MMS.
    /// Everything is in memory under one lock. A command not known here goes back to its sender
    /// unchanged (cInternalObject's internal commands).
    /// </summary>
    public class ImServer : Server {
        /// <summary>FUNC of a new user: login allowed, multichat, voice, file, video, SMS and some
        /// network policies (IMApp.setFuncSettings).</summary>
        public const int DefaultFunc = 32 | 4 | 64 | 128 | 256 | 268435456 | 8192 | 65536 | 524288 | 4194304;

        // Contact flags as IMITContact reads them: 11 authorized, 22 waiting for authorization.
        private const short Authorized = 11;
        private const short Pending = 22;

        /// <summary>An object in a folder of the owner's list: 101 contact, 153 SMS, 155 federated,
        /// 50/51/52/61/71 renamed public contact. A contact waiting for authorization is Pending
        /// and not listed.</summary>
        private class Member {
            public int Folder;
            public short Type;
            public int Id;
            public string Params;
            public bool Pending;
        }

        /// <summary>The owner's side of a private contact; Nick is set by a rename.</summary>
        private class Relation {
            public bool Authorized;
            public string Nick;
        }

        private class Account {
            public int Id;
            public string Name;
            public string First = "", Last = "", Email = "", StatusText = "";
            public short RequireAuth, Status, Picture;
            public int Ip;
            /// <summary>The session logged in, null while offline.</summary>
            public Session Session;
            public readonly List<KeyValuePair<string, byte[]>> Settings = new List<KeyValuePair<string, byte[]>>();
            public int Root;
            public readonly SortedDictionary<int, string> Groups = new SortedDictionary<int, string>();
            public readonly List<Member> Members = new List<Member>();
            public readonly Dictionary<int, Relation> Relations = new Dictionary<int, Relation>();
            /// <summary>Payloads for the next login, sent after its contact list.</summary>
            public readonly List<byte[]> Queue = new List<byte[]>();
            public readonly List<KeyValuePair<string, string>> Sms = new List<KeyValuePair<string, string>>();
            public readonly List<KeyValuePair<string, string>> FederatedSent = new List<KeyValuePair<string, string>>();
            public readonly List<byte[]> Mms = new List<byte[]>();

            public void SetSetting(string name, byte[] value) {
                int i = Settings.FindIndex(s => s.Key == name);
                if (i >= 0)
                    Settings[i] = new KeyValuePair<string, byte[]>(name, value);
                else
                    Settings.Add(new KeyValuePair<string, byte[]>(name, value));
            }
        }

        private readonly object state = new object();
        private readonly Dictionary<int, Account> byId = new Dictionary<int, Account>();
        private readonly Dictionary<string, Account> byName = new Dictionary<string, Account>(StringComparer.OrdinalIgnoreCase);
        private readonly HashSet<string> federated = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<int, byte[]> pictures = new Dictionary<int, byte[]>();
        private int nextFolderId = 500000;
        private int nextFederatedId = 1;

        public ImServer(int tcpPort, int httpPort, string keyFile = null) : base(tcpPort, httpPort, keyFile) {
        }

        #region For tests
        public void SetFunc(string user, int value) {
            lock (state) {
                Account a = Named(user);
                if (a == null)
                    throw new ArgumentException("Unknown user " + user);
                a.SetSetting("FUNC", new Out().Long(value).ToArray());
            }
        }

        /// <summary>The setting's bytes as last stored, or null.</summary>
        public byte[] GetSetting(string user, string name) {
            lock (state) {
                Account a = Named(user);
                if (a == null)
                    return null;
                int i = a.Settings.FindIndex(s => s.Key == name);
                return i < 0 ? null : (byte[])a.Settings[i].Value.Clone();
            }
        }

        /// <summary>The status last set by 1021; 0 once offline.</summary>
        public short GetStatus(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? (short)0 : a.Status;
            }
        }

        public string GetStatusText(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? null : a.StatusText;
            }
        }

        public string GetFirstName(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? null : a.First;
            }
        }

        public string GetLastName(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? null : a.Last;
            }
        }

        public string GetEmail(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? null : a.Email;
            }
        }

        public short GetRequireAuth(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? (short)0 : a.RequireAuth;
            }
        }

        /// <summary>True when the owner's list holds the contact (root or a group), authorized.</summary>
        public bool IsInList(string owner, string contact) {
            return InFolder(owner, contact, null);
        }

        /// <summary>True when the owner's group of that name (any case) holds the contact, authorized.</summary>
        public bool IsInGroup(string owner, string contact, string group) {
            return InFolder(owner, contact, group);
        }

        /// <summary>True while the owner's add of the contact waits for its authorization.</summary>
        public bool IsPending(string owner, string contact) {
            lock (state) {
                Account o = Named(owner), c = Named(contact);
                Relation r;
                return o != null && c != null && o.Relations.TryGetValue(c.Id, out r) && !r.Authorized;
            }
        }

        public bool HasGroup(string owner, string group) {
            lock (state) {
                Account o = Named(owner);
                return o != null && GroupId(o, group) != 0;
            }
        }

        /// <summary>The SMS the user sent (1301): phone and text.</summary>
        public IList<KeyValuePair<string, string>> SmsOutbox(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? new List<KeyValuePair<string, string>>() : a.Sms.ToList();
            }
        }

        /// <summary>The federated messages the user sent (1703): user and text.</summary>
        public IList<KeyValuePair<string, string>> FederatedOutbox(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? new List<KeyValuePair<string, string>>() : a.FederatedSent.ToList();
            }
        }

        /// <summary>The MMS requests the user sent (1801), as sent.</summary>
        public IList<byte[]> MmsStore(string user) {
            lock (state) {
                Account a = Named(user);
                return a == null ? new List<byte[]>() : a.Mms.ToList();
            }
        }

        /// <summary>An SMS from a phone: 2304 [phone][date long, unix seconds][body]. False when
        /// the user is offline (nothing is kept).</summary>
        public bool SmsFromPhone(string user, string phone, string text) {
            int now = (int)DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            return Notify(user, 2304, new Out().Str(phone).Long(now).Str(text).ToArray());
        }

        /// <summary>Puts a name into the federated directory that 1700 looks in.</summary>
        public void AddFederatedUser(string name) {
            lock (state) {
                federated.Add(name);
            }
        }

        /// <summary>A message from a federated user: 2704 [from][text].</summary>
        public bool FederatedMessage(string user, string from, string text) {
            return Notify(user, 2704, new Out().Str(from).Str(text).ToArray());
        }

        /// <summary>The display picture the user uploaded, or null.</summary>
        public byte[] Picture(string user) {
            lock (state) {
                Account a = Named(user);
                byte[] jpeg;
                return a != null && pictures.TryGetValue(a.Id, out jpeg) ? jpeg : null;
            }
        }

        /// <summary>
        /// The web server's display pictures: POST /displaypic/upload.aspx?ID=id keeps the JPEG of
        /// that user, GET /displaypic/pics/id.jpg serves it.
        /// </summary>
        protected override bool OnWebRequest(HttpListenerContext ctx) {
            string path = ctx.Request.Url.AbsolutePath;
            if (!path.StartsWith("/displaypic/", StringComparison.OrdinalIgnoreCase))
                return false;
            int id;
            if (ctx.Request.HttpMethod == "POST" && int.TryParse(ctx.Request.QueryString["ID"], out id)) {
                MemoryStream ms = new MemoryStream();
                ctx.Request.InputStream.CopyTo(ms);
                lock (state)
                    pictures[id] = ms.ToArray();
            } else {
                byte[] jpeg = null;
                lock (state)
                    if (int.TryParse(Path.GetFileNameWithoutExtension(path), out id))
                        pictures.TryGetValue(id, out jpeg);
                if (jpeg == null)
                    ctx.Response.StatusCode = 404;
                else {
                    ctx.Response.ContentType = "image/jpeg";
                    ctx.Response.OutputStream.Write(jpeg, 0, jpeg.Length);
                }
            }
            ctx.Response.Close();
            return true;
        }

        /// <summary>A manager's answer to the user's request: 2230 [authorized byte][usernames].</summary>
        public bool ManagerAuthorization(string user, bool authorized, string usernames) {
            return Notify(user, 2230, new Out().Byte((byte)(authorized ? 1 : 0)).Str(usernames).ToArray());
        }

        /// <summary>A server notice: 210 [title][text].</summary>
        public bool ServerMessage(string user, string title, string text) {
            return Notify(user, 210, new Out().Str(title).Str(text).ToArray());
        }

        private bool Notify(string user, short cmd, byte[] args) {
            lock (state) {
                Account a = Named(user);
                return a != null && Tell(a, MakePayload(0, cmd, args));
            }
        }

        private bool InFolder(string owner, string contact, string group) {
            lock (state) {
                Account o = Named(owner), c = Named(contact);
                if (o == null || c == null)
                    return false;
                int folder = group == null ? 0 : GroupId(o, group);
                if (group != null && folder == 0)
                    return false;
                return o.Members.Any(m => m.Type == 101 && m.Id == c.Id && !m.Pending && (folder == 0 || m.Folder == folder));
            }
        }
        #endregion

        #region Hooks
        protected override void OnUserAdded(int userId, string name) {
            lock (state) {
                Get(userId, name);
            }
        }

        /// <summary>Registration data (kind 1) fills the profile; then 200 USERCONFIG: every
        /// setting as [name][length short][bytes].</summary>
        protected override void OnLoggedIn(Session session, byte kind, byte[] regData) {
            try {
                lock (state) {
                    Account a = Get(session.UserId, session.User);
                    if (kind == 1)
                        ReadRegistration(a, regData);
                    a.Session = session;
                    Out o = new Out();
                    foreach (KeyValuePair<string, byte[]> s in a.Settings)
                        o.Str(s.Key).Short((short)s.Value.Length).Raw(s.Value);
                    Send(a.Id, MakePayload(0, 200, o.ToArray()));
                }
            } catch (Exception e) {
                Trace("Login of {0}: {1}", session.User, e);
            }
        }

        protected override byte[] ReplacedNotice(Session old) {
            return MakePayload(0, 220, null);
        }

        protected override void OnSessionEnded(Session session) {
            try {
                lock (state) {
                    Account a;
                    if (byId.TryGetValue(session.UserId, out a) && a.Session == session)
                        GoOffline(a);
                }
            } catch (Exception e) {
                Trace("End of {0}: {1}", session.User, e);
            }
        }

        protected override void OnPacketReceived(Session session, byte[] payload) {
            base.OnPacketReceived(session, payload);
            if (payload.Length < 6)
                return;
            PacketUtil head = new PacketUtil(payload);
            head.getLong();
            short cmd = head.getInt();
            byte[] args = head.getBA();
            try {
                lock (state) {
                    Dispatch(Get(session.UserId, session.User), cmd, args);
                }
            } catch (Exception e) {
                Trace("Command {0} of {1} failed: {2}", cmd, session.User, e);
            }
        }
        #endregion

        #region Commands
        private void Dispatch(Account a, short cmd, byte[] args) {
            PacketUtil p = new PacketUtil(args);
            switch (cmd) {
                case 100:
                    string name = p.getString();
                    a.SetSetting(name, p.getBA(p.getInt()));
                    break;
                case 101:
                    string removed = p.getString();
                    a.Settings.RemoveAll(s => s.Key == removed);
                    break;
                case 120:
                case 1401:
                    break;
                case 1020:
                    ContactList(a, p.getLong());
                    break;
                case 1021:
                    SetStatus(a, p, args.Length);
                    break;
                case 1040:
                case 1041: {
                    int to = p.getLong();
                    Account t;
                    byId.TryGetValue(to, out t);
                    Deliver(a, t, p.getBA(), cmd == 1041);
                    Tell(a, MakePayload(to, 2042, null));
                    break;
                }
                case 1060:
                case 1061:
                    Deliver(a, Named(p.getString()), p.getBA(), cmd == 1061);
                    break;
                case 1200:
                case 1210:
                    Search(a, cmd, p);
                    break;
                case 1201:
                    AddObject(a, p, args);
                    break;
                case 1202:
                    RemoveObject(a, p);
                    break;
                case 1203:
                    Rename(a, p, args);
                    break;
                case 1205:
                    Authorize(a, p.getLong(), p.getByte() == 0);
                    break;
                case 1220: {
                    Account u;
                    byId.TryGetValue(p.getLong(), out u);
                    Tell(a, UserInfo(a, u, ""));
                    break;
                }
                case 1222:
                    Profile(a, p);
                    break;
                case 1224: {
                    string user = p.getString();
                    Tell(a, UserInfo(a, Named(user), user));
                    break;
                }
                case 1226: {
                    Account o;
                    if (byId.TryGetValue(p.getLong(), out o)) {
                        foreach (Member m in o.Members.Where(m => m.Type == 101 && m.Id == a.Id))
                            Tell(o, MakePayload(0, 1202, new Out().Long(m.Folder).Short(101).Long(a.Id).ToArray()));
                        o.Members.RemoveAll(m => m.Type == 101 && m.Id == a.Id);
                        o.Relations.Remove(a.Id);
                        Tell(o, MakePayload(a.Id, 2225, null));
                    }
                    break;
                }
                case 1301: {
                    string phone = p.getString();
                    p.getLong();
                    a.Sms.Add(new KeyValuePair<string, string>(phone, p.getString()));
                    break;
                }
                case 1700: {
                    string user = p.getString();
                    bool found = federated.Contains(user);
                    if (found) {
                        // A federated user found is put under the root, and the client told so.
                        byte[] add = new Out().Long(a.Root).Short(155).Long(user.ToLowerInvariant().GetHashCode()).Str(user + "|" + user).ToArray();
                        Place(a, a.Root, 155, user.ToLowerInvariant().GetHashCode(), user + "|" + user, false);
                        Tell(a, MakePayload(0, 1201, add));
                    }
                    Tell(a, MakePayload(0, 2700, new Out().Str(user).Short((short)(found ? 0 : 1))
                        .Str(found ? "User found" : "User does not exist").ToArray()));
                    break;
                }
                case 1703: {
                    string user = p.getString();
                    p.getLong();
                    a.FederatedSent.Add(new KeyValuePair<string, string>(user, p.getString()));
                    Tell(a, MakePayload(0, 2703, new Out().Str(user).Long(nextFederatedId++).Short(1).ToArray()));
                    break;
                }
                case 1801:
                    a.Mms.Add(args);
                    break;
                default:
                    Tell(a, MakePayload(0, cmd, args));
                    break;
            }
        }

        /// <summary>
        /// 1020: 2020 of the root (its groups, then what lies in it), one 2020 for each group,
        /// 2023, and then what was kept for this login. A group's id gives that group's 2020 only.
        /// </summary>
        private void ContactList(Account a, int folder) {
            if (folder != 0 && folder != a.Root) {
                if (a.Groups.ContainsKey(folder))
                    Tell(a, FolderContent(a, folder));
                return;
            }
            Tell(a, FolderContent(a, a.Root));
            foreach (int g in a.Groups.Keys)
                Tell(a, FolderContent(a, g));
            Tell(a, MakePayload(0, 2023, null));
            foreach (byte[] q in a.Queue)
                Tell(a, q);
            a.Queue.Clear();
        }

        /// <summary>[folder long] then [type short][id long][params] for each object in it.</summary>
        private byte[] FolderContent(Account a, int folder) {
            Out o = new Out().Long(folder);
            if (folder == a.Root) {
                foreach (KeyValuePair<int, string> g in a.Groups)
                    o.Short(103).Long(g.Key).Str(g.Value);
            }
            foreach (Member m in a.Members.Where(m => m.Folder == folder && !m.Pending).OrderBy(m => Rank(m.Type))) {
                Account c;
                if (m.Type != 101)
                    o.Short(m.Type).Long(m.Id).Str(m.Params);
                else if (byId.TryGetValue(m.Id, out c))
                    o.Short(101).Long(m.Id).Str(Info(a, c));
            }
            return MakePayload(0, 2020, o.ToArray());
        }

        private static int Rank(short type) {
            return type == 153 ? 0 : type == 155 ? 1 : type == 101 ? 3 : 2;
        }

        /// <summary>
        /// 1021 [status][0 short][ip long][text length long][text if any]["00000000"][picture]:
        /// kept, and 2021 to the watchers. Status 0 is how IMApp logs out (SetStatus Offline).
        /// </summary>
        private void SetStatus(Account a, PacketUtil p, int length) {
            a.Status = p.getInt();
            p.getInt();
            a.Ip = p.getLong();
            a.StatusText = p.getLong() > 0 ? p.getString() : "";
            p.getString();
            a.Picture = p.getCursor() + 2 <= length ? p.getInt() : (short)0;
            ToWatchers(a, StatusChange(a));
            if (a.Status == 0)
                a.Session = null;
        }

        private void GoOffline(Account a) {
            a.Session = null;
            if (a.Status != 0) {
                a.Status = 0;
                ToWatchers(a, StatusChange(a));
            }
        }

        /// <summary>2021 [status][ip long][text][picture], about a.</summary>
        private static byte[] StatusChange(Account a) {
            return MakePayload(a.Id, 2021, new Out().Short(a.Status).Long(a.Ip).Str(a.StatusText).Short(a.Picture).ToArray());
        }

        /// <summary>
        /// [plug][kind][rest] as the sender wrote it: 2040 to a target online; else, when it may be
        /// stored, 2041 with the date first for the target's next login; else dropped.
        /// </summary>
        private void Deliver(Account from, Account to, byte[] message, bool store) {
            if (to == null)
                return;
            if (Tell(to, MakePayload(from.Id, 2040, message)))
                return;
            if (store)
                to.Queue.Add(MakePayload(from.Id, 2041, new Out().Date(DateTime.Now).Raw(message).ToArray()));
        }

        /// <summary>
        /// 1210 [text]: the text in the username, first or last name or e-mail. 1200 [user][""]
        /// [first][last][email][""][short][byte][byte][online only]: each field given in its own.
        /// 2200 [id][user][nick][first][last][email][sex][country short][age][flags] per match.
        /// </summary>
        private void Search(Account a, short cmd, PacketUtil p) {
            Func<Account, bool> match;
            if (cmd == 1210) {
                string text = p.getString();
                match = u => Has(u.Name, text) || Has(u.First, text) || Has(u.Last, text) || Has(u.Email, text);
            } else {
                string user = p.getString();
                p.getString();
                string first = p.getString(), last = p.getString(), email = p.getString();
                p.getString();
                p.getInt();
                p.getByte();
                p.getByte();
                bool onlineOnly = p.getByte() != 0;
                match = u => Has(u.Name, user) && Has(u.First, first) && Has(u.Last, last) && Has(u.Email, email)
                    && (!onlineOnly || (u.Session != null && u.Status != 13));
            }
            Out o = new Out();
            foreach (Account u in byId.Values.Where(match).OrderBy(u => u.Id))
                o.Long(u.Id).Str(u.Name).Str(u.Name).Str(u.First).Str(u.Last).Str(u.Email).Str("").Short(0).Byte(0).Byte((byte)Flags(a, u));
            Tell(a, MakePayload(0, 2200, o.ToArray()));
        }

        private static bool Has(string field, string part) {
            return field.IndexOf(part, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// 1201 [parent][type][id][params]. A group gets its id; a private contact goes in at once
        /// when authorized, else waits for the contact's 1205 and the contact gets 2201.
        /// </summary>
        private void AddObject(Account a, PacketUtil p, byte[] args) {
            int parent = p.getLong();
            short type = p.getInt();
            int id = p.getLong();
            string prm = p.getString();
            if (parent == 0)
                parent = a.Root;
            bool folderOk = parent == a.Root || a.Groups.ContainsKey(parent);
            switch (type) {
                case 103: {
                    int gid = GroupId(a, prm);
                    if (gid == 0)
                        gid = nextFolderId++;
                    a.Groups[gid] = prm;
                    Tell(a, MakePayload(0, 1201, new Out().Long(a.Root).Short(103).Long(gid).Str(prm).ToArray()));
                    break;
                }
                case 101: {
                    Account c;
                    if (!folderOk || !byId.TryGetValue(id, out c) || c == a)
                        return;
                    Relation r;
                    if (a.Relations.TryGetValue(id, out r) && r.Authorized) {
                        Place(a, parent, type, id, prm, false);
                        Tell(a, MakePayload(0, 1201, new Out().Long(parent).Short(101).Long(id).Str(Info(a, c)).ToArray()));
                    } else {
                        Place(a, parent, type, id, prm, true);
                        if (r == null) {
                            a.Relations[id] = new Relation();
                            TellOrKeep(c, MakePayload(a.Id, 2201, new Out().Str(a.Name).Str(Info(c, a)).ToArray()));
                        }
                    }
                    break;
                }
                case 153:
                case 155:
                    if (!folderOk)
                        return;
                    Place(a, parent, type, id, prm, false);
                    Tell(a, MakePayload(0, 1201, args));
                    break;
                case 50:
                case 51:
                case 52:
                case 61:
                case 71:
                    Place(a, a.Root, type, id, prm, false);
                    Tell(a, MakePayload(0, 1201, args));
                    break;
            }
        }

        private static void Place(Account a, int folder, short type, int id, string prm, bool pending) {
            Member m = a.Members.Find(x => x.Folder == folder && x.Type == type && x.Id == id);
            if (m == null)
                a.Members.Add(new Member { Folder = folder, Type = type, Id = id, Params = prm, Pending = pending });
            else {
                m.Params = prm;
                m.Pending = m.Pending && pending;
            }
        }

        /// <summary>1202 [parent][type][id]; a group takes what it holds with it. A contact left
        /// in no folder leaves the owner's relations and gets 2225 about the owner.</summary>
        private void RemoveObject(Account a, PacketUtil p) {
            int parent = p.getLong();
            short type = p.getInt();
            int id = p.getLong();
            if (type == 103) {
                if (a.Groups.Remove(id))
                    a.Members.RemoveAll(m => m.Folder == id);
            } else {
                a.Members.RemoveAll(m => m.Folder == parent && m.Type == type && m.Id == id);
            }
            foreach (int c in a.Relations.Keys.ToList()) {
                Account gone;
                if (a.Members.Any(m => m.Type == 101 && m.Id == c))
                    continue;
                a.Relations.Remove(c);
                if (byId.TryGetValue(c, out gone))
                    Tell(gone, MakePayload(a.Id, 2225, null));
            }
            Tell(a, MakePayload(0, 1202, new Out().Long(parent).Short(type).Long(id).ToArray()));
        }

        /// <summary>1203 [type][id][name]: a group's name, a contact's nick, or a renamed public or
        /// SMS/federated contact's params.</summary>
        private void Rename(Account a, PacketUtil p, byte[] args) {
            short type = p.getInt();
            int id = p.getLong();
            string name = p.getString();
            Relation r;
            if (type == 103) {
                if (a.Groups.ContainsKey(id))
                    a.Groups[id] = name;
            } else if (type == 101) {
                if (a.Relations.TryGetValue(id, out r))
                    r.Nick = name;
            } else if (type == 153 || type == 155) {
                foreach (Member m in a.Members.Where(m => m.Type == type && m.Id == id))
                    m.Params = name;
            } else if (type == 50 || type == 51 || type == 52 || type == 61 || type == 71) {
                Place(a, a.Root, type, id, name, false);
            }
            Tell(a, MakePayload(0, 1203, args));
        }

        /// <summary>
        /// 1205 [requester][0 grant / 1 refuse] from the contact asked. Granted: the requester's
        /// waiting memberships count, and it gets 2048 [0], 2226 [11] and, while both are online,
        /// the contact's 2021. Refused: they go, and it gets 2048 [1]. Kept while it is offline.
        /// </summary>
        private void Authorize(Account target, int requesterId, bool grant) {
            Account r;
            Relation rel;
            if (!byId.TryGetValue(requesterId, out r) || !r.Relations.TryGetValue(target.Id, out rel) || rel.Authorized)
                return;
            if (grant) {
                rel.Authorized = true;
                foreach (Member m in r.Members.Where(m => m.Type == 101 && m.Id == target.Id))
                    m.Pending = false;
                TellOrKeep(r, MakePayload(target.Id, 2048, new byte[] { 0 }));
                TellOrKeep(r, MakePayload(target.Id, 2226, new Out().Short(Authorized).ToArray()));
                if (target.Session != null)
                    Tell(r, StatusChange(target));
            } else {
                r.Members.RemoveAll(m => m.Type == 101 && m.Id == target.Id);
                r.Relations.Remove(target.Id);
                TellOrKeep(r, MakePayload(target.Id, 2048, new byte[] { 1 }));
            }
        }

        /// <summary>
        /// 1222 [first][last][""][date][sex][215 short][email][old password][new password]
        /// [require auth short][hide mail][show online][""][""]; 2220 of the user to itself and its
        /// watchers.
        /// </summary>
        private void Profile(Account a, PacketUtil p) {
            a.First = p.getString();
            a.Last = p.getString();
            p.getString();
            p.getDouble();
            p.getString();
            p.getInt();
            a.Email = p.getString();
            string oldPassword = p.getString();
            string newPassword = p.getString();
            a.RequireAuth = p.getInt();
            if (newPassword != "")
                ChangePassword(a.Name, oldPassword, newPassword);
            Tell(a, UserInfo(a, a, a.Name));
            foreach (Account w in Watchers(a))
                Tell(w, UserInfo(w, a, a.Name));
        }

        /// <summary>
        /// [1][first][last][user]["Masculino"][email][date][require auth short][215][0][key], as
        /// IMApp.RegisterAndConnect writes it.
        /// </summary>
        private static void ReadRegistration(Account a, byte[] regData) {
            PacketUtil p = new PacketUtil(regData);
            p.getByte();
            a.First = p.getString();
            a.Last = p.getString();
            p.getString();
            p.getString();
            a.Email = p.getString();
            p.getDouble();
            a.RequireAuth = p.getInt();
        }
        #endregion

        #region Accounts and lists
        private Account Get(int id, string name) {
            Account a;
            if (!byId.TryGetValue(id, out a)) {
                a = new Account { Id = id, Name = name.ToLowerInvariant(), Root = nextFolderId++ };
                a.SetSetting("FUNC", new Out().Long(DefaultFunc).ToArray());
                byId[id] = a;
                byName[a.Name] = a;
            }
            return a;
        }

        private Account Named(string name) {
            Account a;
            return name != null && byName.TryGetValue(name, out a) ? a : null;
        }

        private static int GroupId(Account a, string name) {
            foreach (KeyValuePair<int, string> g in a.Groups) {
                if (string.Equals(g.Value, name, StringComparison.OrdinalIgnoreCase))
                    return g.Key;
            }
            return 0;
        }

        /// <summary>11 authorized (and oneself), 22 waiting for authorization, 0 not in the list.</summary>
        private static short Flags(Account viewer, Account u) {
            Relation r;
            if (viewer == u)
                return Authorized;
            if (!viewer.Relations.TryGetValue(u.Id, out r))
                return 0;
            return r.Authorized ? Authorized : Pending;
        }

        /// <summary>"user|nick|first|last|email|status|flags|ip" as viewer sees u (IMITContact.DoInitContact).</summary>
        private static string Info(Account viewer, Account u) {
            Relation r;
            string nick = viewer.Relations.TryGetValue(u.Id, out r) && !string.IsNullOrEmpty(r.Nick) ? r.Nick : u.Name;
            short status = u.Session != null ? u.Status : (short)0;
            return string.Join("|", u.Name, nick, u.First, u.Last, u.Email, status.ToString(), Flags(viewer, u).ToString(), "");
        }

        /// <summary>2220 [user][info][require auth short], TEID the user; 0 and a bare info for
        /// an unknown one.</summary>
        private static byte[] UserInfo(Account viewer, Account u, string asked) {
            if (u == null)
                return MakePayload(0, 2220, new Out().Str(asked).Str(asked + "|" + asked + "||||" + "|0|").Short(0).ToArray());
            return MakePayload(u.Id, 2220, new Out().Str(u.Name).Str(Info(viewer, u)).Short(u.RequireAuth).ToArray());
        }

        /// <summary>The users online that have u authorized in their list.</summary>
        private IEnumerable<Account> Watchers(Account u) {
            return byId.Values.Where(w => w != u && w.Session != null && Flags(w, u) == Authorized).ToList();
        }

        private void ToWatchers(Account u, byte[] payload) {
            foreach (Account w in Watchers(u))
                Tell(w, payload);
        }

        /// <summary>Sends to the user while logged in; false when offline.</summary>
        private bool Tell(Account a, byte[] payload) {
            return a.Session != null && Send(a.Id, payload);
        }

        private void TellOrKeep(Account a, byte[] payload) {
            if (!Tell(a, payload))
                a.Queue.Add(payload);
        }
        #endregion

        /// <summary>Builds parameters in PacketUtil's format, growing as needed.</summary>
        private sealed class Out {
            private readonly MemoryStream ms = new MemoryStream();

            public Out Byte(byte b) {
                ms.WriteByte(b);
                return this;
            }

            public Out Short(short v) {
                return Byte((byte)v).Byte((byte)(v >> 8));
            }

            public Out Long(int v) {
                return Byte((byte)v).Byte((byte)(v >> 8)).Byte((byte)(v >> 16)).Byte((byte)(v >> 24));
            }

            public Out Str(string s) {
                return Raw(Encoding.GetEncoding("iso-8859-1").GetBytes(s ?? "")).Byte(0);
            }

            public Out Date(DateTime d) {
                byte[] b = new byte[8];
                new PacketUtil(b).addDate(d);
                return Raw(b);
            }

            public Out Raw(byte[] b) {
                ms.Write(b, 0, b.Length);
                return this;
            }

            public byte[] ToArray() {
                return ms.ToArray();
            }
        }
    }
}

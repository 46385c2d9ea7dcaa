// Stand-in for an LDAP directory server (Active Directory or eDirectory) on 127.0.0.1: LDAPv3 simple
// bind, search (base, one level, subtree; all RFC 4511 filters but extensible match; size limit),
// unbind. A user binds with its DN, its sAMAccountName (also as DOMAIN\name) or its
// userPrincipalName and its userPassword. As Active Directory, it searches only for a bound user
// unless AllowAnonymous is set.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LdapDirectory
{
    public sealed class LdapServer : IDisposable
    {
        private const int Success = 0, OperationsError = 1, ProtocolError = 2, SizeLimitExceeded = 4, NoSuchObject = 32, InvalidCredentials = 49;

        private readonly TcpListener listener;
        private readonly Thread acceptThread;
        private readonly List<TcpClient> clients = new List<TcpClient>();
        private volatile bool stopped;

        public readonly DirectoryData Data;
        public bool AllowAnonymous;
        /// <summary>What the clients asked, one line per request ("BIND ...", "SEARCH ...").</summary>
        public readonly List<string> Requests = new List<string>();

        public LdapServer(DirectoryData data, int port = 0)
        {
            Data = data;
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            acceptThread = new Thread(AcceptLoop) { IsBackground = true, Name = "LdapDirectory" };
            acceptThread.Start();
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        /// <summary>An LDAP URL of this server for the base DN, as DirectoryEntry takes it.</summary>
        public string Url(string baseDn) { return "LDAP://127.0.0.1:" + Port + "/" + baseDn; }

        private void AcceptLoop()
        {
            while (!stopped)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch { return; }
                lock (clients) clients.Add(client);
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Log(string line) { lock (Requests) Requests.Add(line); }

        private void Serve(TcpClient client)
        {
            string boundDn = null;
            try
            {
                using (client)
                using (NetworkStream stream = client.GetStream())
                {
                    BerNode message;
                    while (!stopped && (message = BerNode.Read(stream)) != null)
                    {
                        long id = message.Children[0].Integer;
                        BerNode op = message.Children[1];
                        switch (op.Tag)
                        {
                            case 0x60: boundDn = Bind(stream, id, op); break;
                            case 0x42: Log("UNBIND"); return;
                            case 0x63: Search(stream, id, op, boundDn); break;
                            case 0x50: break; // abandon
                            case 0x77: Send(stream, id, Result(0x78, ProtocolError, "", "Unsupported extended operation.")); break;
                            default: Send(stream, id, Result(op.Tag + 1, ProtocolError, "", "Unsupported operation.")); break;
                        }
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            finally { lock (clients) clients.Remove(client); }
        }

        private string Bind(Stream stream, long id, BerNode op)
        {
            string name = op.Children[1].Text;
            string password = op.Children[2].Text;
            Log("BIND " + name);
            if (name.Length == 0 && password.Length == 0)
            {
                Send(stream, id, Result(0x61, Success, "", ""));
                return null;
            }
            Entry user = FindUser(name);
            string stored = user == null ? null : user.First("userPassword");
            if (stored == null || stored != password)
            {
                Send(stream, id, Result(0x61, InvalidCredentials, "", "80090308: LdapErr: DSID-0C09044E, comment: AcceptSecurityContext error, data 52e, v2580"));
                return null;
            }
            Send(stream, id, Result(0x61, Success, "", ""));
            return user.Dn;
        }

        private Entry FindUser(string name)
        {
            string account = name.Contains("\\") ? name.Substring(name.LastIndexOf('\\') + 1) : name;
            lock (Data.Entries)
                return Data.Entries.FirstOrDefault(e =>
                    (name.Contains("=") && DirectoryData.NormalizeDn(e.Dn) == DirectoryData.NormalizeDn(name))
                    || string.Equals(e.First("sAMAccountName"), account, StringComparison.OrdinalIgnoreCase)
                    || string.Equals(e.First("userPrincipalName"), name, StringComparison.OrdinalIgnoreCase));
        }

        private void Search(Stream stream, long id, BerNode op, string boundDn)
        {
            string baseDn = op.Children[0].Text;
            int scope = (int)op.Children[1].Integer;
            long sizeLimit = op.Children[3].Integer;
            bool typesOnly = op.Children[5].Value.Length > 0 && op.Children[5].Value[0] != 0;
            BerNode filter = op.Children[6];
            List<string> wanted = op.Children[7].Children.Select(c => c.Text).ToList();
            Log("SEARCH " + baseDn + " scope=" + scope + " " + DirectoryData.FilterText(filter) + " [" + string.Join(",", wanted) + "]");

            if (boundDn == null && !AllowAnonymous)
            {
                Send(stream, id, Result(0x65, OperationsError, "", "000004DC: LdapErr: DSID-0C090A5C, comment: In order to perform this operation a successful bind must be completed on the connection., data 0, v3839"));
                return;
            }
            if (baseDn.Length > 0 && Data.Find(baseDn) == null)
            {
                Send(stream, id, Result(0x65, NoSuchObject, "", "0000208D: NameErr: DSID-0310020A, problem 2001 (NO_OBJECT), data 0, best match of:"));
                return;
            }
            List<Entry> found;
            lock (Data.Entries) found = Data.Entries.Where(e => DirectoryData.InScope(e, baseDn, scope) && DirectoryData.Matches(e, filter)).ToList();
            int sent = 0;
            foreach (Entry e in found)
            {
                if (sizeLimit > 0 && sent == sizeLimit)
                {
                    Send(stream, id, Result(0x65, SizeLimitExceeded, "", "Size limit exceeded"));
                    return;
                }
                Send(stream, id, EntryMessage(e, wanted, typesOnly));
                sent++;
            }
            Send(stream, id, Result(0x65, Success, "", ""));
        }

        private static byte[] EntryMessage(Entry e, List<string> wanted, bool typesOnly)
        {
            bool all = wanted.Count == 0 || wanted.Contains("*");
            var names = new List<string>(all ? e.Attributes.Keys : Enumerable.Empty<string>());
            if (all && !e.Attributes.ContainsKey("distinguishedName")) names.Add("distinguishedName");
            foreach (string w in wanted)
                if (w != "*" && w != "1.1" && e.Values(w) != null && !names.Contains(w, StringComparer.OrdinalIgnoreCase)) names.Add(w);
            var attrs = names.Select(n => BerNode.Sequence(0x30, BerNode.Str(n),
                BerNode.Sequence(0x31, typesOnly ? new byte[0][] : e.Values(n).Select(v => BerNode.Element(0x04, v)).ToArray()))).ToArray();
            return BerNode.Sequence(0x64, BerNode.Str(e.Dn), BerNode.Sequence(0x30, attrs));
        }

        private static byte[] Result(int tag, int code, string matchedDn, string message)
        {
            return BerNode.Sequence(tag, BerNode.Int(0x0A, code), BerNode.Str(matchedDn), BerNode.Str(message));
        }

        private static void Send(Stream stream, long id, byte[] op)
        {
            byte[] msg = BerNode.Sequence(0x30, BerNode.Int(0x02, id), op);
            lock (stream) stream.Write(msg, 0, msg.Length);
        }

        public void Dispose()
        {
            stopped = true;
            listener.Stop();
            lock (clients) foreach (var c in clients.ToList()) c.Close();
        }
    }
}

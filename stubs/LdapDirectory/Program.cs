// Start of the LDAP directory stand-in:
//   mono LdapDirectory.exe [--port 3890] --ldif tree.ldif [--anonymous]
// Serves the LDIF tree on 127.0.0.1 until it is stopped, and prints each request.
using System;
using System.IO;
using System.Threading;

namespace LdapDirectory
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 3890;
            string ldif = null;
            bool anonymous = false;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--ldif": ldif = args[++i]; break;
                    case "--anonymous": anonymous = true; break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            if (ldif == null) { Console.Error.WriteLine("usage: LdapDirectory.exe [--port N] --ldif tree.ldif [--anonymous]"); return 2; }
            using (var server = new LdapServer(DirectoryData.FromLdif(File.ReadAllText(ldif)), port) { AllowAnonymous = anonymous })
            {
                Console.WriteLine("LDAP directory stand-in on ldap://127.0.0.1:" + server.Port + "/ with " + server.Data.Entries.Count + " entries");
                int logged = 0;
                while (true)
                {
                    Thread.Sleep(300);
                    lock (server.Requests)
                        for (; logged < server.Requests.Count; logged++)
                            Console.WriteLine(server.Requests[logged]);
                }
            }
        }
    }
}

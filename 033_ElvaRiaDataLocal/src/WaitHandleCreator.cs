using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;

namespace ElvaRia.Data.Local
{
    /// <summary>
    /// Creates a named mutex that the World SID (Everyone) can fully control, so processes running
    /// under other accounts or services can open the same name.
    /// </summary>
    public class WaitHandleCreator
    {
        public static Mutex CreateMutex(string mutexId)
        {
            Mutex waitHandle = new Mutex(false, mutexId);
            MutexAccessRule rule = new MutexAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                            MutexRights.FullControl,
                            AccessControlType.Allow);
            MutexSecurity mutexSecurity = new MutexSecurity();
            mutexSecurity.AddAccessRule(rule);
            // Changing the security of a mutex opened by name needs rights to change its
            // permissions; if the process lacks them, this throws.
            // Mono has no Windows ACLs (PlatformNotSupportedException): the ACL is applied on Windows only.
            if (System.Environment.OSVersion.Platform == System.PlatformID.Win32NT) waitHandle.SetAccessControl(mutexSecurity);
            return waitHandle;
        }
    }
}

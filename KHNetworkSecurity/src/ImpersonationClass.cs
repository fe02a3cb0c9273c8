using System;
using System.Runtime.InteropServices;
using System.Security.Principal;
using Microsoft.Win32.SafeHandles;

namespace KHNetworkSecurity
{
    /// <summary>
    /// Runs the calling thread as another Windows account (advapi32's LogonUser, then
    /// WindowsIdentity.Impersonate) until Dispose.
    /// </summary>
    public class ImpersonationClass : IDisposable
    {
        private const int LOGON32_LOGON_INTERACTIVE = 2;
        private const int LOGON32_PROVIDER_DEFAULT = 0;

        [DllImport("advapi32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern bool LogonUser(string lpszUsername, string lpszDomain, string lpszPassword, int dwLogonType, int dwLogonProvider, out SafeAccessTokenHandle phToken);

        private readonly string msName;
        private SafeAccessTokenHandle moToken;
        private WindowsImpersonationContext moContext;

        public ImpersonationClass(string sName)
        {
            msName = sName;
        }

        public void StartImpersonation(string sUser, string sDomain, string sPassword)
        {
            if (!LogonUser(sUser, sDomain, sPassword, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, out moToken))
            {
                throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Cannot log on as " + sDomain + "\\" + sUser + " " + msName);
            }
            moContext = WindowsIdentity.Impersonate(moToken.DangerousGetHandle());
        }

        public void Dispose()
        {
            if (moContext != null) moContext.Undo();
            moContext = null;
            if (moToken != null) moToken.Dispose();
            moToken = null;
        }
    }
}

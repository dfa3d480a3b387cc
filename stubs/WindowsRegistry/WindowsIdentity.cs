// Stand-in for Windows' user identity (System.Security.Principal), with just the members
// TightVncPassSetter calls: the administrator is root.
using System;

namespace System.Security.Principal
{
    public enum WindowsBuiltInRole
    {
        Administrator = 544
    }

    public sealed class WindowsIdentity
    {
        private WindowsIdentity() { }

        public static WindowsIdentity GetCurrent() => new();
    }

    public sealed class WindowsPrincipal
    {
        public WindowsPrincipal(WindowsIdentity ntIdentity) { }

        public bool IsInRole(WindowsBuiltInRole role) =>
            role == WindowsBuiltInRole.Administrator && Environment.IsPrivilegedProcess;
    }
}

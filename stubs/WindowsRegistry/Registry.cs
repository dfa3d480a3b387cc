// Stand-in for the Windows registry (Microsoft.Win32), with just the members TightVncPassSetter calls.
// Each key is a folder under the folder that REGISTRY_ROOT names (else "registry" beside the program),
// e.g. <root>/HKEY_LOCAL_MACHINE/SOFTWARE/TightVNC/Server, and each value a text file named after it:
// binary as hex digits, DWord as a decimal number.
using System;
using System.IO;

namespace Microsoft.Win32
{
    public enum RegistryValueKind
    {
        Binary = 3,
        DWord = 4
    }

    public static class Registry
    {
        public static readonly RegistryKey LocalMachine = new(Path.Combine(
            Environment.GetEnvironmentVariable("REGISTRY_ROOT") ?? Path.Combine(AppContext.BaseDirectory, "registry"),
            "HKEY_LOCAL_MACHINE"));
    }

    public sealed class RegistryKey : IDisposable
    {
        private readonly string folder;

        internal RegistryKey(string folder) => this.folder = folder;

        public RegistryKey CreateSubKey(string subkey, bool writable)
        {
            string path = Path.Combine(folder, subkey.Replace('\\', Path.DirectorySeparatorChar));
            Directory.CreateDirectory(path);
            return new RegistryKey(path);
        }

        public void SetValue(string name, object value, RegistryValueKind valueKind) =>
            File.WriteAllText(Path.Combine(folder, name), valueKind == RegistryValueKind.Binary
                ? Convert.ToHexString((byte[])value)
                : Convert.ToUInt32(value).ToString());

        public void Dispose() { }
    }
}

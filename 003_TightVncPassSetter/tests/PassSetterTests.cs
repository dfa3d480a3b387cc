/*
 * Runs the built password setter as a separate process with the registry kept as folders under a
 * per-test temp root. It then reads back the values it wrote and checks which tvnserver processes
 * are running. Stored passwords are hex DES blocks that Decrypt turns back into text. Dispose
 * kills every tvnserver on the machine, not just this test's, and then deletes the folder tree.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Xunit;

namespace TightVncPassSetter.Tests
{
    // Runs the built program through its executable, as root (the administrator here), with the
    // registry stand-in kept in a folder of the test's own.
    public class PassSetterTests : IDisposable
    {
        private readonly string root = Directory.CreateTempSubdirectory("vnc-registry").FullName;
        private string ServerKey => Path.Combine(root, "HKEY_LOCAL_MACHINE", "SOFTWARE", "TightVNC", "Server");

        public void Dispose()
        {
            // Kill(true) also ends child processes, so no server started by the program outlives
            // the test.
            foreach (Process p in Process.GetProcessesByName("tvnserver")) p.Kill(true);
            Directory.Delete(root, true);
        }

        private string Run(params string[] args)
        {
            // Starts the native launcher in the test output folder rather than going through
            // dotnet.
            var psi = new ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, "TightVncPassSetter"), args)
            {
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            // Points the program's registry writes into this test's folder.
            psi.Environment["REGISTRY_ROOT"] = root;
            using var proc = Process.Start(psi)!;
            string output = proc.StandardOutput.ReadToEnd() + proc.StandardError.ReadToEnd();
            proc.WaitForExit();
            return output;
        }

        // Killed servers can linger a moment as zombies, which the process list still names.
        private static int[] RunningServers() => Process.GetProcessesByName("tvnserver").Where(p =>
        {
            // The process state letter follows the ")" closing the command name, so ") Z " marks a
            // zombie. A process gone before the read throws and is excluded.
            try { return !File.ReadAllText($"/proc/{p.Id}/stat").Contains(") Z "); }
            catch (IOException) { return false; }
        }).Select(p => p.Id).ToArray();

        private static string Decrypt(string hex)
        {
            using DES des = DES.Create();
            des.Key = new byte[] { 0x01, 0x23, 0x45, 0x67, 0x89, 0xAB, 0xCD, 0xEF };
            // ECB without padding: 16 hex digits give exactly one 8-byte block.
            byte[] plain = des.DecryptEcb(Convert.FromHexString(hex), PaddingMode.None);
            // Passwords shorter than 8 characters fill the block with NULs, which are trimmed
            // away.
            return Encoding.ASCII.GetString(plain).TrimEnd('\0');
        }

        [Fact]
        public void SetPasswords_WritesEncryptedValues_AndRestartsServer()
        {
            // The first run starts a server; Single() also asserts exactly one is running.
            Run("old", "old");
            int oldServer = RunningServers().Single();

            string output = Run("abc12345", "view1");

            Assert.Contains("abc12345", output);
            Assert.Equal(16, File.ReadAllText(Path.Combine(ServerKey, "Password")).Length);
            Assert.Equal("abc12345", Decrypt(File.ReadAllText(Path.Combine(ServerKey, "Password"))));
            Assert.Equal("view1", Decrypt(File.ReadAllText(Path.Combine(ServerKey, "PasswordViewOnly"))));
            Assert.Equal("1", File.ReadAllText(Path.Combine(ServerKey, "UseVncAuthentication")));
            // A different PID shows the program replaced the server rather than leaving the old
            // one.
            Assert.NotEqual(oldServer, RunningServers().Single());
        }

        [Fact]
        public void Guards_WrongArgumentsOrPasswords_WriteNothing()
        {
            Assert.Contains("TightVncPassSetter.exe <ControlPwd>", Run());
            Assert.Contains("TightVncPassSetter.exe <ControlPwd>", Run("a", "b", "c"));
            // Nine characters exceed the 8 allowed, and the next call's view-only password is
            // non-ASCII.
            Assert.Contains("1~8자의 ASCII", Run("123456789"));
            Assert.Contains("1~8자의 ASCII", Run("pass", "비밀"));
            // No key folder means the guards returned before anything was written.
            Assert.False(Directory.Exists(ServerKey));

            // Owning this named mutex makes the program see another instance; it is released
            // before disposal because this thread owns it.
            using (var other = new Mutex(true, @"Global\TightVncPassSetter.OneInstance"))
            {
                Assert.Contains("이미 실행 중", Run("pass"));
                other.ReleaseMutex();
            }
            Assert.False(Directory.Exists(ServerKey));
        }

        [Fact]
        public void EmptyViewOnlyPassword_LeavesStoredOneUntouched()
        {
            Directory.CreateDirectory(ServerKey);
            // The view-only value is seeded beforehand so the test can show an empty second
            // argument leaves it byte for byte unchanged.
            File.WriteAllText(Path.Combine(ServerKey, "PasswordViewOnly"), "0011223344556677");

            Run("pass", "");

            Assert.Equal("pass", Decrypt(File.ReadAllText(Path.Combine(ServerKey, "Password"))));
            Assert.Equal("0011223344556677", File.ReadAllText(Path.Combine(ServerKey, "PasswordViewOnly")));
        }
    }
}

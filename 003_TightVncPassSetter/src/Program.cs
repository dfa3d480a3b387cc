/*
 * Sets the TightVNC server's control password and optional view-only password from the command
 * line, then restarts the server so it picks them up. Main holds a global mutex so only one copy
 * runs. If it is not an administrator, it relaunches itself elevated with the same arguments,
 * re-quoted so they parse back unchanged. The elevated copy validates the arguments, encrypts each
 * password into an 8-byte block and writes the blocks under the machine-wide server key. Finally
 * it kills any running tvnserver and starts the one in the program's own folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Win32;

namespace TightVncPassSetter
{
    internal static class Program
    {
        /// <summary>
        /// DES key used by EncryptVncPassword for every password, so equal passwords always produce
        /// equal stored bytes.
        /// </summary>
        private static readonly byte[] MagicKey = { 0x01, 0x23, 0x45, 0x67, 0x89, 0xAB, 0xCD, 0xEF };
        private const string RegPath  = @"SOFTWARE\TightVNC\Server";
        private const string MutexName = @"Global\TightVncPassSetter.OneInstance";

        public static void Main(string[] args)
        {
            // The mutex is global, so a second copy in any session exits; it is closed before
            // the elevated copy below starts, so that copy can own it.
            using var mtx = new Mutex(initiallyOwned: true, name: MutexName, out bool first);
            if (!first)
            {
                Console.Error.WriteLine("이미 실행 중이므로 종료합니다.");
                return;
            }

            if (!IsAdministrator())
            {
                mtx.ReleaseMutex();
                mtx.Dispose();
                ElevateSelf(args);
                return;
            }

            // This check runs only after elevation, so a bad argument count still brings up the
            // UAC prompt before usage is printed.
            if (args.Length is < 1 or > 2)
            {
                Usage();
                return;
            }

            string controlPwd  = args[0];
            string? viewOnlyPwd = args.Length == 2 ? args[1] : null;

            // An empty view-only argument skips validation and becomes null, so WriteReg leaves
            // any existing PasswordViewOnly value untouched.
            if (!IsValidPwd(controlPwd) || (viewOnlyPwd is { Length: >0 } && !IsValidPwd(viewOnlyPwd)))
            {
                Console.Error.WriteLine("각 비밀번호는 1~8자의 ASCII 문자열이어야 합니다.");
                return;
            }

            WriteReg(EncryptVncPassword(controlPwd),
                     viewOnlyPwd is { Length: >0 } v ? EncryptVncPassword(v) : null);

            RestartTvnServer();

            // 완료 메시지 (녹색으로 출력, 이후는 원래 색으로 복원)
            Console.ForegroundColor = ConsoleColor.Green;
            Console.WriteLine("\nTightVNC 서버가 재시작되었습니다.");
            Console.WriteLine($"▶ 원격제어 패스워드 : {controlPwd}");
            if (viewOnlyPwd is { Length: >0 })
                Console.WriteLine($"▶   View-only 패스워드 : {viewOnlyPwd}");
            Console.ResetColor();
        }

        private static void Usage()
        {
            Console.WriteLine("사용법: TightVncPassSetter.exe <ControlPwd> [ViewOnlyPwd]");
            Console.WriteLine("  • ControlPwd  : 원격제어 가능 비밀번호 (필수, 1–8자)");
            Console.WriteLine("  • ViewOnlyPwd : 뷰-온리 비밀번호 (선택, 1–8자)");
        }

        private static bool IsAdministrator()
            => new WindowsPrincipal(WindowsIdentity.GetCurrent())
                 .IsInRole(WindowsBuiltInRole.Administrator);

        private static void ElevateSelf(string[] args)
        {
            var exe   = Process.GetCurrentProcess().MainModule!.FileName!;
            var quoted = string.Join(' ', args.Select(QuoteArg));
            var psi = new ProcessStartInfo
            {
                FileName        = exe,
                Arguments       = quoted,
                UseShellExecute = true,
                Verb            = "runas"
            };
            // If the user declines UAC or the start fails, the exception is swallowed and this
            // unelevated copy exits without changing anything.
            try { Process.Start(psi); } catch { /* UAC 거부 등 무시 */ }
        }

        private static string QuoteArg(string a)
        {
            // Backslashes before a quote are doubled and the quote is escaped, following the
            // Windows command-line rules; e.g. a\"b becomes a\\\"b.
            string escaped = Regex.Replace(a, @"(\\*)""", @"$1$1\""");
            // Trailing backslashes are doubled so they do not escape the closing quote added next;
            // e.g. C:\dir\ becomes C:\dir\\ inside the quotes.
            escaped = Regex.Replace(escaped, @"(\\+)$", "$1$1");
            return $"\"{escaped}\"";
        }

        /// <summary>
        /// Accepts 1 to 8 printable ASCII characters, space through tilde, so every password fits
        /// the single 8-byte block that EncryptVncPassword encrypts.
        /// </summary>
        private static bool IsValidPwd(string s)
            => s.Length is > 0 and <= 8 && s.All(c => c >= ' ' && c <= '~');

        private static byte[] EncryptVncPassword(string password)
        {
            // A shorter password leaves the rest of buf zero; e.g. "abc" is encrypted as bytes 61
            // 62 63 00 00 00 00 00.
            byte[] buf = new byte[8];
            Encoding.ASCII.GetBytes(password.AsSpan(), buf);

            using DES des = DES.Create();
            des.Mode    = CipherMode.ECB;
            // No padding is needed because the input is exactly one block, so the output is
            // exactly 8 bytes.
            des.Padding = PaddingMode.None;

            byte[] outBuf = new byte[8];
            using ICryptoTransform enc = des.CreateEncryptor(MagicKey, new byte[8]);
            enc.TransformBlock(buf, 0, 8, outBuf, 0);
            return outBuf;
        }

        private static void WriteReg(byte[] controlEnc, byte[]? viewEnc)
        {
            using RegistryKey key = Registry.LocalMachine
                                          .CreateSubKey(RegPath, true)
                              ?? throw new InvalidOperationException("레지스트리를 열 수 없습니다.");
            key.SetValue("Password",               controlEnc, RegistryValueKind.Binary);
            key.SetValue("UseVncAuthentication",   1,           RegistryValueKind.DWord);
            if (viewEnc is not null)
                key.SetValue("PasswordViewOnly",   viewEnc,    RegistryValueKind.Binary);
        }

        private static void RestartTvnServer()
        {
            // 기존 프로세스(서비스 X) 종료
            foreach (Process p in Process.GetProcessesByName("tvnserver"))
            {
                // Kill(true) also ends child processes; failures such as an already exited process
                // are ignored so the restart continues.
                try { p.Kill(true); } catch { }
            }

            // The server is looked for next to this program; if it is missing, the registry has
            // already been updated but no server is started.
            var exeDir  = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule!.FileName)!;
            var vncPath = Path.Combine(exeDir, "tvnserver.exe");

            if (!File.Exists(vncPath))
            {
                Console.Error.WriteLine($"tvnserver.exe를 찾을 수 없습니다: {vncPath}");
                return;
            }

            Process.Start(new ProcessStartInfo(vncPath, "-run")
            {
                UseShellExecute = false,
                CreateNoWindow  = true
            });
        }
    }
}

/*
 * Runs the benchmark program end to end and checks its exit code, its printed output and the files
 * it leaves behind. Each test copies the built program, its dependencies and furmark.exe into a
 * fresh temp folder, and may replace furmark.exe with a shell script. It then starts the program
 * through the dotnet host. The program sees only the adapters named in the DXGI_ADAPTERS variable
 * that Run sets, so each test chooses the video memory. UseFurmark must come before the Run it
 * should affect, and Dispose deletes everything written.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.Json;
using Xunit;

namespace FurMark2AutoBench.Tests
{
    // Each test runs the built program from its own copy, as a user starts it, with the stand-in
    // furmark.exe beside it or a script of the test's own in its place.
    public class BenchmarkTests : IDisposable
    {
        /// <summary>
        /// 2^30 = 1073741824 bytes, so 16 * GiB in the first test is 17179869184.
        /// </summary>
        private const long GiB = 1L << 30;
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own folder and nothing
        /// leaks between tests.
        /// </summary>
        private readonly string dir = Directory.CreateTempSubdirectory("furmark-bench").FullName;
        private string FurmarkPath => Path.Combine(dir, "Tools", "FurMark2", "furmark.exe");

        public BenchmarkTests()
        {
            // Paths are relative to the test output folder, and the same layout is kept so the
            // program finds Tools/FurMark2/furmark.exe beside itself.
            foreach (string file in new[] { "FurMark2AutoBench.dll", "FurMark2AutoBench.runtimeconfig.json",
                                            "FurMark2AutoBench.deps.json", "SharpDX.DXGI.dll", "Tools/FurMark2/furmark.exe" })
            {
                // For top-level files the parent is the temp folder itself, which already exists,
                // so only Tools/FurMark2 is really created.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(dir, file)));
                File.Copy(Path.Combine(AppContext.BaseDirectory, file), Path.Combine(dir, file));
            }
        }

        /// <summary>
        /// The recursive delete also removes result JSON, logs and copied CSVs the program wrote.
        /// </summary>
        public void Dispose() => Directory.Delete(dir, true);

        private (int ExitCode, string Output) Run(string adapters)
        {
            // Uses the host named by DOTNET_HOST_PATH when set, else whatever "dotnet" resolves to
            // on PATH.
            var psi = new ProcessStartInfo(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH") ?? "dotnet")
            {
                ArgumentList = { Path.Combine(dir, "FurMark2AutoBench.dll") },
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            // Format is "<dedicated bytes>:<shared bytes>[:software]" joined by ';'; an empty
            // string yields no adapter.
            psi.Environment["DXGI_ADAPTERS"] = adapters;
            using var proc = Process.Start(psi);
            // Stdout then stderr are appended into one string, so assertions match text from
            // either stream.
            string output = proc.StandardOutput.ReadToEnd() + proc.StandardError.ReadToEnd();
            // ExitCode is only valid once the process has exited.
            proc.WaitForExit();
            return (proc.ExitCode, output);
        }

        private void UseFurmark(string script)
        {
            // The shebang lets the program launch the script as if it were the executable.
            File.WriteAllText(FurmarkPath, "#!/bin/sh\n" + script);
            // 0b111_101_101 is octal 755: owner read/write/execute, group and others read/execute.
            File.SetUnixFileMode(FurmarkPath, (UnixFileMode)0b111_101_101);
        }

        private JsonElement Result() =>
            JsonDocument.Parse(File.ReadAllText(Path.Combine(dir, "FurMark2_result.json"))).RootElement;

        [Fact]
        public void Benchmark_PicksResolutionFromLargestHardwareAdapter_AndWritesResult()
        {
            // The 16 GiB adapter is software and skipped, so the 8 GiB one decides and gives
            // 2560x1440.
            var (exitCode, output) = Run($"{16 * GiB}:0:software;{8 * GiB}:0");

            Assert.Equal(0, exitCode);
            Assert.Contains("--width 2560 --height 1440", output);
            Assert.Matches(@"Score : \d+\u2003FPS : [0-9.]+", output);
            Assert.Contains("- GPU 0:", File.ReadAllText(Path.Combine(dir, "FurMark2_stdout.txt")));
            JsonElement json = Result();
            Assert.Matches(@"^\d+$", json.GetProperty("score").GetString());
            Assert.Matches(@"^[0-9.]+$", json.GetProperty("fps").GetString());
            // The combined key must equal the three single values joined by " / ".
            Assert.Equal(json.GetProperty("FPS_min/avg/max").GetString(),
                $"{json.GetProperty("FPS_min").GetString()} / {json.GetProperty("FPS_avg").GetString()} / {json.GetProperty("FPS_max").GetString()}");
            Assert.False(string.IsNullOrEmpty(json.GetProperty("GPU_0").GetProperty("name").GetString()));
        }

        [Fact]
        public void CsvFallback_TakesNewestCsvWrittenSinceStart_AndCopiesIt()
        {
            // old.csv is backdated to 2000 so it predates the run, and the output line has no
            // score, which forces the CSV path. The expected 200 and 60.25 come from row
            // "2;200;60.25", so the trailing "end" line must be passed over.
            UseFurmark("""
                d=$(dirname "$0")/logs; mkdir -p "$d"
                printf 'frame;score;fps\n1;999;99.9\n' > "$d/old.csv"; touch -d '2000-01-01' "$d/old.csv"
                printf 'frame;score;fps\n1;100;50.5\n2;200;60.25\nend\n' > "$d/run.csv"
                echo "benchmark finished without a score"
                """);

            var (exitCode, _) = Run("");

            Assert.Equal(0, exitCode);
            JsonElement json = Result();
            Assert.Equal("200", json.GetProperty("score").GetString());
            Assert.Equal("60.25", json.GetProperty("fps").GetString());
            // The chosen CSV is copied into the program's own folder.
            Assert.True(File.Exists(Path.Combine(dir, "run.csv")));
        }

        [Fact]
        public void Failures_MissingFurmarkExitsWith1_NoScoreWritesNAAndExitsWith2()
        {
            // echo succeeds, so the script exits 0; exit code 2 comes from the missing score, not
            // from the tool failing.
            UseFurmark("echo crashed");
            var (exitCode, _) = Run("");
            Assert.Equal(2, exitCode);
            JsonElement json = Result();
            Assert.Equal("N/A", json.GetProperty("score").GetString());
            Assert.Equal("N/A", json.GetProperty("fps").GetString());

            // The result JSON from the first run is still there, so only the exit code is checked
            // here.
            File.Delete(FurmarkPath);
            Assert.Equal(1, Run("").ExitCode);
        }

        [Theory]
        [InlineData("", "1920", "1080")]                              // no hardware adapter: 0 GB
        [InlineData("8589934591:0", "1920", "1080")]                  // just under 8 GiB
        [InlineData("8589934592:0", "2560", "1440")]                  // 8 GiB
        [InlineData("12884901888:0", "3840", "2160")]                 // 12 GiB
        [InlineData("0:12884901888", "3840", "2160")]                 // shared memory where dedicated is 0
        [InlineData("12884901888:0:software", "1920", "1080")]        // software adapters are skipped
        [InlineData("4294967296:0;12884901888:0", "3840", "2160")]    // the largest adapter wins, not the first
        public void Resolution_FollowsVramThresholds(string adapters, string width, string height)
        {
            // furmark.exe is left as copied; only the command line the program prints is checked.
            Assert.Contains($"--width {width} --height {height}", Run(adapters).Output);
        }

        [Fact]
        public void QuickStats_KeepFirstMetaKeyAndLastGpuBullet_AndEscapeJson()
        {
            // Duplicate meta keys, a value with backslashes and quotes, a real tab and two
            // temperature bullets under one GPU exercise parsing and JSON escaping together.
            UseFurmark("""
                echo '- renderer: first'
                echo '- renderer: second'
                printf '%s\n' '- path: C:\bench\"x"'
                printf '%s\t%s\n' '- columns: a' 'b'
                echo '- GPU 0: Test GPU'
                echo '  . temperature: 60'
                echo '  . temperature: 75'
                echo 'Score = 5, FPS = 6'
                """);

            Run("");

            JsonElement json = Result();
            Assert.Equal("first", json.GetProperty("renderer").GetString());
            // In C# this literal is C:\bench\"x", so the program must escape both backslashes and
            // quotes for the JSON to parse back.
            Assert.Equal("C:\\bench\\\"x\"", json.GetProperty("path").GetString());
            Assert.Equal("a\tb", json.GetProperty("columns").GetString());
            Assert.Equal("75", json.GetProperty("GPU_0").GetProperty("temperature").GetString());
            Assert.Equal("Test GPU", json.GetProperty("GPU_0").GetProperty("name").GetString());
        }
    }
}

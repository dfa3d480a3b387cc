/*
 * Runs a FurMark executable in benchmark mode, picks the render resolution from the largest
 * adapter memory reported by DXGI, and turns its console output into a score, an FPS value and a
 * JSON summary. Standard output and standard error go into one shared buffer. That buffer is saved
 * as a text log and searched for the score. If the search fails, the newest CSV written under the
 * FurMark folder since launch is read instead and copied next to this program. The same buffer
 * also supplies the "- key: value" lines and the GPU block that, together with the final score and
 * FPS, are written as hand-built JSON. Exit code 1 means the executable is missing, and exit code
 * 2 means no score was found.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using SharpDX.DXGI;

namespace FurMark2AutoBench
{
    internal class Program
    {

        static void Main()
        {
            // ──────────────────────────────────────
            // 1) 바이너리 위치 & VRAM 감지
            // ──────────────────────────────────────
            string exeDir = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\');
            // furmark.exe가 있는 하위 폴더 경로를 구성합니다.
            string furmarkSubDir = Path.Combine(exeDir, "Tools", "FurMark2");
            string furmarkPath = Path.Combine(furmarkSubDir, "furmark.exe");

            if (!File.Exists(furmarkPath))
            {
                Console.Error.WriteLine($"❌ FurMark 실행 파일이 없습니다: {furmarkPath}");
                // Exits here, before any adapter query or launch, so no log or JSON file is
                // produced.
                Environment.Exit(1);
            }

            // VRAM(GB)
            double vramGB = GetPrimaryGpuVramGB();
            Console.WriteLine($"[INFO] VRAM ≈ {vramGB:F1} GB");

            // 벤치마트 옵션
            int durationMs = 1800000;      // 30 분
            int width, height;
            // The thresholds are in GiB from GetPrimaryGpuVramGB. For example, 12.0 selects
            // 3840x2160, 10.0 selects 2560x1440, and 0 (no hardware adapter found) falls through
            // to 1920x1080.
            if (vramGB >= 12) { width = 3840; height = 2160; }   // 4K
            else if (vramGB >= 8) { width = 2560; height = 1440; }   // QHD
            else { width = 1920; height = 1080; }   // FHD

            string[] opts = {
            "--demo furmark-vk",
            "--benchmark",
            $"--width {width}",
            $"--height {height}",
            $"--duration-ms {durationMs}",
            "--no-score-box",
            "--print-render-speed"
        };
            // The options are joined with single spaces and not quoted, which works only because
            // none of the values contains a space.
            string optionLine = string.Join(" ", opts);
            Console.WriteLine($"[INFO] 실행 인자: {optionLine}");

            // ──────────────────────────────────────
            // 2) 실행
            // ──────────────────────────────────────
            var psi = new ProcessStartInfo
            {
                FileName = furmarkPath,
                Arguments = optionLine,
                WorkingDirectory = furmarkSubDir,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                StandardOutputEncoding = Encoding.UTF8,
                CreateNoWindow = true
            };

            // Taken before the process starts, so the CSV fallback accepts only files last written
            // during or after this run.
            DateTime startTime = DateTime.Now;
            var logBuilder = new StringBuilder();

            using (var proc = new Process())
            {
                proc.StartInfo = psi;
                // The output and error events can run on different threads, so both handlers lock
                // the same builder. A null Data marks the end of a stream and is skipped.
                proc.OutputDataReceived += (_, e) => { if (e.Data != null) lock (logBuilder) logBuilder.AppendLine(e.Data); };
                proc.ErrorDataReceived += (_, e) => { if (e.Data != null) lock (logBuilder) logBuilder.AppendLine(e.Data); };

                proc.Start();
                // Asynchronous reading can begin only after Start, and it must begin for the
                // events above to fire.
                proc.BeginOutputReadLine();
                proc.BeginErrorReadLine();
                // The parameterless WaitForExit also waits for the redirected streams to reach
                // their end, so the buffer is complete before it is read below.
                proc.WaitForExit();
            }

            // 전체 로그를 텍스트 파일로 저장
            string logFilePath = Path.Combine(exeDir, "FurMark2_stdout.txt");
            // The log is written before any parsing, so it exists even when both score sources
            // fail.
            File.WriteAllText(logFilePath, logBuilder.ToString());
            Console.WriteLine($"[INFO] 로그 저장: {logFilePath}");

            // ──────────────────────────────────────
            // 3) 점수/FPS 파싱 (stdout → CSV)
            // ──────────────────────────────────────
            string txt = logBuilder.ToString();
            // Standard output is tried first. The CSV is consulted only when no Score/FPS pair
            // appears in the text.
            bool ok = TryParseScoreStdout(txt, out string score, out string fps);

            if (!ok)
            {
                // furmark 폴더에 저장된 최신 CSV 검사
                ok = TryParseScoreCsv(furmarkSubDir, startTime,
                                          out score, out fps, out string csvPath);

                if (ok)
                {
                    // 찾은 CSV 를 exe 폴더로 복사
                    File.Copy(csvPath, Path.Combine(exeDir, Path.GetFileName(csvPath)), true);
                }
            }

            if (!ok)
            {
                // Replaces the nulls left by the failed parsers, so the printed line and the JSON
                // always carry a value.
                score = fps = "N/A";
                Console.Error.WriteLine("❌ 점수 파싱 실패 (stdout·CSV 모두).");
            }

            Console.WriteLine();
            Console.WriteLine($"✅ Score : {score}\u2003FPS : {fps}");

            // FurMark 가 남긴 Quick stats 섹션 파싱
            var stats = ParseFurMarkQuickStats(txt);

            // 1) meta 단락에 최종 점수/FPS 덧붙이기
            stats["score"] = score;
            // These assignments overwrite any existing "score" or "fps" entries. Keys are
            // case-sensitive, so a parsed "Score" key would be kept separately.
            stats["fps"] = fps;

            // 2) JSON 파일 저장 (exe 폴더)
            string jsonPath = Path.Combine(exeDir, "FurMark2_result.json");
            string json = BuildJsonString(stats);
            // Encoding.UTF8 makes WriteAllText emit a UTF-8 byte order mark at the start of the
            // file.
            File.WriteAllText(jsonPath, json, Encoding.UTF8);

            Console.WriteLine($"[INFO] 결과 JSON 저장: {jsonPath}");

            // 종료 코드
            if (!ok) Environment.ExitCode = 2;
        }

        // ────────────── VRAM 조회 ────────────── 
        private static double GetPrimaryGpuVramGB()
        {
            // Holds the largest memory size seen across all non-software adapters, not just the
            // first adapter's, and stays 0 if none qualify.
            long maxMemBytes = 0;

            using (var factory = new Factory1())          // DXGI 1.1 팩토리
            {
                // The loop has no bound and ends only when GetAdapter1 throws with NotFound. Any
                // other DXGI error propagates out of this method.
                for (int index = 0; ; index++)
                {
                    Adapter1 adapter = null;
                    try
                    {
                        adapter = factory.GetAdapter1(index);
                    }
                    catch (SharpDX.SharpDXException ex)
                        when (ex.ResultCode == ResultCode.NotFound) // 어댑터 더 없음
                    {
                        break;
                    }

                    // The using block disposes each adapter, including ones skipped by the
                    // continue below.
                    using (adapter)
                    {
                        AdapterDescription1 desc = adapter.Description1;

                        // 0) 소프트웨어 어댑터(WARP 등)는 건너뜀
                        if ((desc.Flags & AdapterFlags.Software) != 0) continue;

                        // 1) Dedicated VRAM → 2) Shared → 3) 둘 다 0 이면 0GB
                        long mem = (long)desc.DedicatedVideoMemory;

                        // Adapters that report no dedicated memory are measured by their shared
                        // system memory instead.
                        if (mem == 0) mem = (long)desc.SharedSystemMemory;

                        if (mem > maxMemBytes) maxMemBytes = mem;
                    }
                }
            }

            // For example, 8589934592 bytes / 1024 / 1024 / 1024 = 8.0, which selects the
            // 2560x1440 branch in Main.
            return maxMemBytes / 1024.0 / 1024.0 / 1024.0;   // GB (binary GiB)
        }
        /// <summary>
        /// Singleline lets the lazy .*? cross line breaks, so the first "Score" and the next "FPS"
        /// after it may be on different lines. The score must be an integer, while the FPS may
        /// contain dots. "Score = 12345, FPS = 69.42" yields "12345" and "69.42".
        /// </summary>
        static bool TryParseScoreStdout(string txt, out string score, out string fps)
        {
            // 예: "Score = 12345, FPS = 69.42— completed successfully."
            var m = Regex.Match(
                txt,
                @"Score\s*[:=]\s*(\d+).*?FPS\s*[:=]\s*([0-9.]+)",
                RegexOptions.IgnoreCase |
                RegexOptions.Singleline);

            if (m.Success)
            {
                score = m.Groups[1].Value;
                fps = m.Groups[2].Value;
                return true;
            }
            score = fps = null;
            return false;
        }

        /// <summary>
        /// Searches dir and its subfolders and orders the files newest first. It takes the first
        /// file written at or after start. It then reads the last line that starts with digits
        /// followed by ';'. Column 0 is ignored. For example, "7;12345;69.4" gives score "12345"
        /// and fps "69.4".
        /// </summary>
        static bool TryParseScoreCsv(string dir, DateTime start,
                                    out string score, out string fps,
                                    out string csvPath)
        {
            // All three outputs are set up front, so every false return leaves them null.
            score = fps = csvPath = null;

            // 방금 실행된 이후 만들어진 *.csv 찾기
            var csvFile = Directory.GetFiles(dir, "*.csv", SearchOption.AllDirectories)
                                    .Select(f => new FileInfo(f))
                                    .OrderByDescending(f => f.LastWriteTime)
                                    .FirstOrDefault(f => f.LastWriteTime >= start);

            if (csvFile == null) return false;

            // 숫자로 시작하는 마지막 라인 읽기
            string line = File.ReadLines(csvFile.FullName)
                               .LastOrDefault(l => Regex.IsMatch(l, @"^\d+;"));

            if (line == null) return false;

            var cols = line.Split(';');
            // A matching line needs at least two semicolons to supply both values.
            if (cols.Length < 3) return false;

            score = cols[1];
            fps = cols[2];
            csvPath = csvFile.FullName;
            return true;
        }

        /// <summary>
        /// FurMark Quick-stats 섹션 + GPU N 블록을 동시에 파싱한다.
        /// 반환 Dictionary
        ///   "FPS_min", "FPS_avg", "FPS_max" …등
        ///   "GPU_0"  : {name, VRAM, driver, …}   ← dot-bullet 키·값
        /// </summary>
        private static Dictionary<string, object> ParseFurMarkQuickStats(string content)
        {
            // Values are either strings from meta lines or, for the "GPU_n" entry, a
            // Dictionary<string,string>. BuildJsonString handles both.
            var stats = new Dictionary<string, object>();

            /* 1) FurMark meta 섹션: "- key: value"
             *----------------------------------------*/
            var metaRegex = new Regex(
                "^\\s*-\\s*(?<key>\\S[^\\:]+)\\:\\s*(?<val>.+)$",
                RegexOptions.Multiline);

            foreach (Match m in metaRegex.Matches(content))
            {
                string key = m.Groups["key"].Value.Trim();
                string val = m.Groups["val"].Value.Trim();

                // 공통 정제
                key = key.Replace(" ", "_").Replace("(", "").Replace(")", "").Replace("-", "");

                // When a key repeats, the first value is kept.
                if (!stats.ContainsKey(key))
                    stats[key] = val;
            }

            /*── FPS_min/avg/max 세 값을 개별 필드로 확장 ──*/
            if (stats.TryGetValue("FPS_min/avg/max", out object combined) &&
                combined is string combStr)
            {
                // "- FPS (min/avg/max): 10 / 20 / 30" produces the key "FPS_min/avg/max" after
                // cleanup, and splitting it gives "10", "20" and "30". Any count other than three
                // leaves only the combined entry.
                var parts = combStr.Split('/');
                if (parts.Length == 3)
                {
                    stats["FPS_min"] = parts[0].Trim();
                    stats["FPS_avg"] = parts[1].Trim();
                    stats["FPS_max"] = parts[2].Trim();
                }
            }

            /* 2) GPU 블록: "- GPU 0: Microsoft Basic Render …" + ". key: value" 들
             *----------------------------------------*/
            var gpuHdr = new Regex(
                "^- GPU\\s+(?<index>\\d+):\\s*(?<desc>.+)$",
                RegexOptions.Multiline);

            // Only the first GPU header is used. That header also matched the meta regex as the
            // string key "GPU_0", which the dictionary assigned below replaces.
            var gpuMatch = gpuHdr.Match(content);
            if (gpuMatch.Success)
            {
                string gpuIndex = gpuMatch.Groups["index"].Value;   // "0"
                string gpuName = gpuMatch.Groups["desc"].Value.Trim();

                var sub = new Dictionary<string, string>();
                sub["name"] = gpuName;

                var bulletRegex = new Regex(
                    "^\\s*\\.\\s*(?<key>[^:]+)\\:\\s*(?<val>.*)$",
                    RegexOptions.Multiline);

                // GPU 블록은 gpuMatch.Index 이후부터 파일 끝까지
                string afterGpu = content.Substring(gpuMatch.Index + gpuMatch.Length);

                foreach (Match m in bulletRegex.Matches(afterGpu))
                {
                    string k = m.Groups["key"].Value.Trim();
                    string v = m.Groups["val"].Value.Trim();

                    // Only spaces are replaced here. Unlike meta keys, GPU keys keep parentheses
                    // and hyphens.
                    k = k.Replace(" ", "_");

                    // When a key repeats, a later line overwrites an earlier one.
                    sub[k] = v;
                }

                // stats["GPU_0"] = {…}
                stats["GPU_" + gpuIndex] = sub;
            }

            return stats;
        }

        /// <summary>
        /// Keys are written in dictionary enumeration order, indented two spaces per level, with a
        /// comma after every entry except the last. Nested dictionaries open inline after their
        /// key. A nested object at level 1 has its keys at four spaces and its closing brace at
        /// two. Values that are neither strings nor dictionaries are written as quoted ToString
        /// text, and null becomes "".
        /// </summary>
        private static string BuildJsonString(Dictionary<string, object> data, int indentLevel = 0)
        {
            // Used only for the closing brace, so it lines up with the key that owns this object.
            var indent = new string(' ', indentLevel * 2);
            var sb = new StringBuilder();
            sb.Append("{\r\n");

            var keys = data.Keys.ToArray();
            for (int i = 0; i < keys.Length; i++)
            {
                var key = keys[i];
                var value = data[key];

                sb.Append(new string(' ', (indentLevel + 1) * 2));

                // 키는 항상 문자열
                sb.AppendFormat("\"{0}\": ", JsonEscape(key));

                // 값이 또 Dictionary ? 재귀 호출
                if (value is string s)
                {
                    sb.AppendFormat("\"{0}\"", JsonEscape(s));
                }
                else if (value is Dictionary<string, string> dicSS)
                {
                    sb.Append(DictStringStringToJson(dicSS, indentLevel + 1));
                }
                else if (value is Dictionary<string, object> dicSO)
                {
                    // 중첩 Dictionary<string,object>
                    sb.Append(BuildJsonString(dicSO, indentLevel + 1));
                }
                else
                {
                    // 그 외 기본 타입(숫자, bool 등) → 문자열화
                    sb.AppendFormat("\"{0}\"", JsonEscape(value?.ToString() ?? ""));
                }

                if (i < keys.Length - 1) sb.Append(",");
                sb.Append("\r\n");
            }

            sb.Append(indent).Append("}");
            return sb.ToString();
        }

        /// <summary>
        /// Dictionary<string,string> → JSON 문자열 생성
        /// </summary>
        private static string DictStringStringToJson(Dictionary<string, string> dic, int indentLevel)
        {
            // Uses the same layout as BuildJsonString, but every value is a quoted, escaped
            // string.
            var indent = new string(' ', indentLevel * 2);
            var sb = new StringBuilder();
            sb.Append("{\r\n");

            var keys = dic.Keys.ToArray();
            for (int i = 0; i < keys.Length; i++)
            {
                var k = keys[i];
                var v = dic[k];
                sb.Append(new string(' ', (indentLevel + 1) * 2));
                sb.AppendFormat("\"{0}\": \"{1}\"", JsonEscape(k), JsonEscape(v));
                if (i < keys.Length - 1)
                    sb.Append(",");
                sb.Append("\r\n");
            }

            sb.Append(indent).Append("}");
            return sb.ToString();
        }

        /// <summary>
        /// JSON 문자열 안에서 이스케이프해야 할 특수문자(“ 와 \, 제어 문자)를 처리
        /// </summary>
        private static string JsonEscape(string s)
        {
            // Backslashes must be doubled first. Otherwise the backslash added in front of each
            // quote would itself be doubled. Control characters become \uXXXX escapes.
            return Regex.Replace(s
                .Replace("\\", "\\\\")
                .Replace("\"", "\\\""), @"[\u0000-\u001f]", m => $"\\u{(int)m.Value[0]:x4}");
        }


    }
}

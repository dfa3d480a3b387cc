// Stand-in for the SharpDX.DXGI package (a device API: the real one calls Windows' dxgi.dll), with just
// the members FurMark2AutoBench calls. The adapters are the ones the environment variable DXGI_ADAPTERS
// names: separated by ';', each "<dedicated bytes>:<shared bytes>", with ":software" appended for a
// software adapter. Unset means no adapter.
using System;

namespace SharpDX
{
    public class SharpDXException : Exception
    {
        public SharpDXException(int resultCode) : base($"HRESULT: [0x{resultCode:X8}]") => ResultCode = resultCode;

        public int ResultCode { get; }
    }
}

namespace SharpDX.DXGI
{
    public static class ResultCode
    {
        public static readonly int NotFound = unchecked((int)0x887A0002);   // DXGI_ERROR_NOT_FOUND
    }

    [Flags]
    public enum AdapterFlags
    {
        None = 0,
        Software = 2
    }

    public struct AdapterDescription1
    {
        public long DedicatedVideoMemory;
        public long SharedSystemMemory;
        public AdapterFlags Flags;
    }

    public class Adapter1 : IDisposable
    {
        public AdapterDescription1 Description1 { get; init; }

        public void Dispose() { }
    }

    public class Factory1 : IDisposable
    {
        private readonly string[] adapters = (Environment.GetEnvironmentVariable("DXGI_ADAPTERS") ?? "")
            .Split(';', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

        public Adapter1 GetAdapter1(int index)
        {
            // Past the last adapter DXGI answers DXGI_ERROR_NOT_FOUND.
            if (index >= adapters.Length) throw new SharpDXException(ResultCode.NotFound);

            string[] parts = adapters[index].Split(':');
            return new Adapter1
            {
                Description1 = new AdapterDescription1
                {
                    DedicatedVideoMemory = long.Parse(parts[0]),
                    SharedSystemMemory = long.Parse(parts[1]),
                    Flags = parts.Length > 2 && parts[2] == "software" ? AdapterFlags.Software : AdapterFlags.None
                }
            };
        }

        public void Dispose() { }
    }
}

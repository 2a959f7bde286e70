using System;
using System.Diagnostics;
using System.IO;

namespace OximetryTests
{
    /// <summary>
    /// The serial oximeter stand-in (stubs/serial-oximeter) on a pseudo-terminal of its own, with
    /// the given options; its log is read back through Log().
    /// </summary>
    sealed class Emulator : IDisposable
    {
        readonly Process process;
        readonly string log = Path.GetTempFileName();

        public string PortPath { get; }

        public Emulator(string options = "")
        {
            var script = Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/serial-oximeter/oxiemu.py");
            process = Process.Start(new ProcessStartInfo("python3", $"\"{script}\" --log \"{log}\" {options}") {
                RedirectStandardInput = true, RedirectStandardOutput = true, UseShellExecute = false
            });
            PortPath = process.StandardOutput.ReadLine();
        }

        public string[] Log() { return File.ReadAllLines(log); }

        public void Dispose()
        {
            process.Kill();
            process.WaitForExit();
            File.Delete(log);
        }
    }
}

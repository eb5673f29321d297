using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace libPrivifen.Tests
{
    /// <summary>
    /// Runs a program (the timing console stand-in, or socat) and keeps the lines it prints.
    /// </summary>
    public sealed class ConsoleStandIn : IDisposable
    {
        private readonly Process _process;
        private readonly List<string> _lines = new List<string>();

        public ConsoleStandIn(string program, string arguments)
        {
            _process = Process.Start(new ProcessStartInfo(program, arguments)
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
            });
            _process.OutputDataReceived += (o, e) => { if (e.Data != null) lock (_lines) _lines.Add(e.Data); };
            _process.BeginOutputReadLine();
        }

        /// <summary>
        /// The console stand-in on UDP 21100 (the tests' App.config) or on a serial device.
        /// </summary>
        public static ConsoleStandIn Start(string arguments)
        {
            ConsoleStandIn console = new ConsoleStandIn("mono", Path.Combine(AppContext.BaseDirectory, "TimingConsole.exe") + " " + arguments);
            Assert.True(WaitFor(() => console.Lines.Any(l => l.StartsWith("Listening"))));
            return console;
        }

        public List<string> Lines { get { lock (_lines) return _lines.ToList(); } }

        /// <summary>
        /// The data of each packet of the given type code that the console received.
        /// </summary>
        public List<string> Received(string code)
        {
            return Lines.Where(l => l.StartsWith("R <SOH>" + code)).Select(l => l.Substring(l.IndexOf("<STX>") + 5)).ToList();
        }

        public void Type(string line)
        {
            _process.StandardInput.WriteLine(line);
            _process.StandardInput.Flush();
        }

        public static bool WaitFor(Func<bool> condition, int seconds = 10)
        {
            for (int i = 0; i < seconds * 10 && !condition(); i++) Thread.Sleep(100);
            return condition();
        }

        public void Dispose()
        {
            if (!_process.HasExited) _process.Kill();
            _process.WaitForExit();
        }
    }
}

/*
 * xUnit tests of the SWISS gateway's file monitor, each running in a fresh temporary folder that
 * Dispose deletes after turning the monitor off. The constructor records every status, error and
 * data event into lists, and takes locks because WaitFor reads those lists while events may still
 * be arriving. WriteEventFile builds an event XML of Diving_ elements. Tests that depend on the
 * file watcher poll with WaitFor instead of asserting at once. They cover kept settings, the
 * checks EnableMonitor makes, one data event per content change, the six-field summary, and
 * switching off when the file is deleted.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using libSwiss;
using Xunit;

namespace libSwiss.Tests
{
    // Runs with MONO_IOMAP=all (the code joins folder and file with a backslash) and
    // MONO_MANAGED_WATCHER=1, as .ci/run and the README start it.
    public class SwissGatewayTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "swiss-" + Guid.NewGuid().ToString("N"));
        private readonly cSwissGateway _gateway = new cSwissGateway();
        private readonly List<string> _status = new List<string>();
        private readonly List<string> _errors = new List<string>();
        private readonly List<string> _data = new List<string>();

        public SwissGatewayTests()
        {
            Directory.CreateDirectory(_folder);
            _gateway.MonitorStatusMessage += s => { lock (_status) _status.Add(s); };
            _gateway.MonitorError += s => { lock (_errors) _errors.Add(s); };
            _gateway.MonitorData += s => { lock (_data) _data.Add(s); };
        }

        public void Dispose()
        {
            _gateway.DisableMonitor();
            Directory.Delete(_folder, true);
        }

        private void WriteEventFile(string round, string previousTotal)
        {
            // Names and values are paired by index, so both arrays must keep the same length of
            // 21; scores 6 to 9 are empty strings and appear as empty fields in the expected data
            // line.
            string[] names = { "Round", "NextDiverOrder1", "NextDiver", "NextDiverDive", "NextDiverDD", "PreviousDiver",
                "PreviousDiverOrder", "PreviousDiverDive", "PreviousDiverDD", "PreviousDiverScore1", "PreviousDiverScore2",
                "PreviousDiverScore3", "PreviousDiverScore4", "PreviousDiverScore5", "PreviousDiverScore6", "PreviousDiverScore7",
                "PreviousDiverScore8", "PreviousDiverScore9", "PreviousDiverPenalty", "PreviousDiverDiveScore", "PreviousDiverTotalScore" };
            string[] values = { round, "4", "Ann Lee", "105B", "2.4", "Bea Roe", "3", "201A", "1.5", "6.5", "7.0", "6.5", "7.0",
                "6.0", "", "", "", "", "0", "30.00", previousTotal };
            // Each pair becomes an element such as <Diving_Round>2</Diving_Round>; the title is
            // written before these pairs and is not part of the MonitorData line.
            string body = string.Concat(names.Select((n, i) => $"<Diving_{n}>{values[i]}</Diving_{n}>"));
            File.WriteAllText(Path.Combine(_folder, "event.xml"), $"<data><Diving_CompetitionTitle>Spring 1m</Diving_CompetitionTitle>{body}</data>");
        }

        /// <summary>
        /// Polls up to 100 times at 100 ms, about ten seconds, then evaluates once more so the
        /// result reflects the state after the last sleep.
        /// </summary>
        private static bool WaitFor(Func<bool> condition)
        {
            for (int i = 0; i < 100 && !condition(); i++) Thread.Sleep(100);
            return condition();
        }

        [Fact]
        public void EventFileAndNameAreKept()
        {
            _gateway.SetEventFile(_folder, "event.xml");
            _gateway.SetEventName("Women 1m");

            Assert.Equal(_folder, _gateway.GetEventFilePath());
            Assert.Equal("event.xml", _gateway.GetEventFileName());
            Assert.Equal("Women 1m", _gateway.GetEventName());
        }

        [Fact]
        public void EnableMonitorChecksTheFileBeforeTurningOn()
        {
            // The first call has no file set and the second names a file not yet written; both
            // must add an error, leave the monitor off and add no status message.
            _gateway.EnableMonitor();
            _gateway.SetEventFile(_folder, "event.xml");
            _gateway.EnableMonitor();
            Assert.Equal(new[] { "Event file not specified. SWISS Monitoring not started.",
                "Event file not found in the selected folder. SWISS Monitoring not started." }, _errors);
            Assert.False(_gateway.IsMonitorOn());

            WriteEventFile("1", "0.00");
            _gateway.EnableMonitor();
            Assert.True(_gateway.IsMonitorOn());
            _gateway.DisableMonitor();
            Assert.False(_gateway.IsMonitorOn());
            Assert.Equal(new[] { "Monitor is ON", "Monitor is OFF" }, _status);
        }

        [Fact]
        public void WrittenEventFileRaisesItsDataOnce()
        {
            WriteEventFile("1", "0.00");
            _gateway.SetEventFile(_folder, "event.xml");
            _gateway.EnableMonitor();

            // Rewriting with round 2 and total 58.50 must yield exactly one data event: the 21
            // values joined by '|' in element order, with four empty fields between 6.0 and 0.
            WriteEventFile("2", "58.50");
            Assert.True(WaitFor(() => _data.Count == 1));
            Assert.Equal("2|4|Ann Lee|105B|2.4|Bea Roe|3|201A|1.5|6.5|7.0|6.5|7.0|6.0|||||0|30.00|58.50", _data[0]);

            // Only the timestamp changes here, not the contents, and two seconds later there must
            // still be just one data event.
            File.SetLastWriteTime(Path.Combine(_folder, "event.xml"), DateTime.Now.AddMinutes(1));
            Thread.Sleep(2000);
            Assert.Single(_data);

            // Truncated XML must produce an error beginning 'xml load error >> ' and no further
            // data event.
            File.WriteAllText(Path.Combine(_folder, "event.xml"), "<data><Diving_Round>");
            Assert.True(WaitFor(() => _errors.Any(e => e.StartsWith("xml load error >> "))));
            Assert.Single(_data);
        }

        [Fact]
        public void EventAndCurrentDiverDataJoinsSixFields()
        {
            _gateway.SetEventFile(_folder, "event.xml");
            // Before the file exists the summary is an empty string and no exception is thrown.
            Assert.Equal(string.Empty, _gateway.GetEventAndCurrentDiverData());

            WriteEventFile("3", "0.00");
            // Expected are the title followed by round, next diver order, name, dive and DD, the
            // first five values written.
            Assert.Equal("Spring 1m|3|4|Ann Lee|105B|2.4", _gateway.GetEventAndCurrentDiverData());
        }

        [Fact]
        public void DeletingTheWatchedFileTurnsTheMonitorOff()
        {
            WriteEventFile("1", "0.00");
            _gateway.SetEventFile(_folder, "event.xml");
            _gateway.EnableMonitor();

            // Deleting the file alone must raise the deletion error and switch the monitor off,
            // with no DisableMonitor call.
            File.Delete(Path.Combine(_folder, "event.xml"));
            Assert.True(WaitFor(() => _errors.Contains("SWISS event file being monitored was deleted. Monitor turned off.")));
            Assert.False(_gateway.IsMonitorOn());
        }
    }
}

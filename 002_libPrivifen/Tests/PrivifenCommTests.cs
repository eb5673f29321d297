using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using Xunit;

// The link ports come from App.config and each test opens them: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace libPrivifen.Tests
{
    public class PrivifenCommTests : IDisposable
    {
        private readonly cPrivifenComm _comm = new cPrivifenComm();
        /// <summary>
        /// Link threads write this list and the test thread reads it, hence the lock in Record and
        /// the copy returned by Events.
        /// </summary>
        private readonly List<string> _events = new List<string>();
        private readonly List<ConfigOptions> _config = new List<ConfigOptions>();

        public PrivifenCommTests()
        {
            _comm.StatusMessage += s => Record("status " + s);
            _comm.ErrorMessage += s => Record("error " + s);
            _comm.VersionNumber += s => Record("version " + s);
            _comm.Connected += (o, e) => Record("connected");
            _comm.Disconnected += (o, e) => Record("disconnected");
            _comm.JudgeStatus += (o, e) => Record(string.Format("judge status {0} {1}", e.JudgeNumber, e.JudgeStatus));
            _comm.ReceiveAward += (o, e) => Record(string.Format("award {0} {1}", e.JudgeNumber, e.JudgeAward));
            // Each DiveConfigInfo adds its options, and tests pick them out by title.
            _comm.DiveConfigInfo += (o, e) => { lock (_config) _config.AddRange(e.ConfigOptionList); };

            // Reaches the console as 127000000001, with each octet padded to three digits, as the
            // handshake test checks.
            _comm.ComputerIPAddress = "127.0.0.1";
            _comm.SetEventInformation("Women 1 Meter", "1M", 2, 5, "A", "F", 7);
            // The scoreboard packet splits "105B" into dive number 105 and position letter B, and
            // places the letter after the description.
            _comm.CurrentNextDiver("CURRENT", 3, "Ann Lee", "North Shore", 152.35f, "105B", "Forward 2 1/2 Pike", 2.4f, 1, 0);
            _comm.CurrentNextDiver("NEXT", 4, "Bea Roe", "East Side", 140.1f, "5233D", "Back 1 1/2 Twist", 2.0f, 2, 0);
            _comm.AddLeaderboardDiver(1, 1, 3, "Ann Lee", "North Shore", 152.35f, true);
            _comm.AddLeaderboardDiver(2, 2, 4, "Bea Roe", "East Side", 140.1f, false);
            // Appears in the scoreboard packet as " 1 12.25" at offset 711.
            _comm.SetOvertakePosition(1, 1, 12.25f);
        }

        public void Dispose()
        {
            _comm.Disconnect();
        }

        private void Record(string e) { lock (_events) _events.Add(e); }

        private List<string> Events { get { lock (_events) return _events.ToList(); } }

        /// <summary>
        /// Polls for up to ten seconds; the text must match exactly.
        /// </summary>
        private bool Saw(string e) { return ConsoleStandIn.WaitFor(() => Events.Contains(e)); }

        private ConsoleStandIn ConnectOverNetwork()
        {
            ConsoleStandIn console = ConsoleStandIn.Start("udp 21100");
            _comm.ConnectionType = Globals.ConnectionTypeEnum.NETWORK;
            // Connect returns before the handshake ends, so the helper waits for the Connected
            // event.
            _comm.Connect();
            Assert.True(Saw("connected"));
            return console;
        }

        [Fact]
        public void NetworkConnectDoesTheWholeHandshake()
        {
            using (ConsoleStandIn console = ConnectOverNetwork())
            {
                Assert.True(_comm.IsConnected);
                Assert.Equal("127.0.0.1", _comm.OmniIPAddress);
                Assert.Equal("1", _comm.OmniTimerID);
                Assert.True(Saw("version Timing console stand-in 1.0"));
                // 0901 is the ACCESS request and 0002 the STARTUP request; both begin with the
                // computer's padded address.
                Assert.Equal("127000000001", console.Received("0901").Single().Substring(0, 12));
                Assert.Equal("127000000001", console.Received("0002").Single().Substring(0, 12));
                Assert.Single(console.Received("006007"));
                lock (_config)
                {
                    // Only the network handshake yields a Connected To option; the serial test
                    // checks that it is absent.
                    Assert.Equal("OMNI1", _config.Single(c => c.colTitle == "Connected To").colDescription);
                    Assert.Equal(8, _config.Single(c => c.colTitle == "# of Lines").colValue);
                    Assert.Equal("Multicast", _config.Single(c => c.colTitle == "Scoreboard Port").colDescription);
                    Assert.Equal("80 %", _config.Single(c => c.colTitle == "Intensity Level").colDescription);
                }
            }
        }

        [Fact]
        public void SerialConnectOverASocatPair()
        {
            using (new ConsoleStandIn("socat", "pty,raw,echo=0,link=/tmp/privifen-tests-com11 pty,raw,echo=0,link=/tmp/privifen-tests-com12"))
            {
                // socat needs a moment to create its links, and the library is expected to list
                // them as COM11 and COM12.
                Assert.True(ConsoleStandIn.WaitFor(() => _comm.AllSerialPorts.Intersect(new[] { "COM11", "COM12" }).Count() == 2));
                Assert.Contains("COM11", _comm.AvailableSerialPorts);
                using (ConsoleStandIn console = ConsoleStandIn.Start("serial /tmp/privifen-tests-com12"))
                {
                    _comm.ConnectionType = Globals.ConnectionTypeEnum.RS232;
                    _comm.COMPort = "COM11";
                    _comm.Connect();
                    Assert.True(Saw("connected"));
                    Assert.True(Saw("version Timing console stand-in 1.0"));
                    // Over RS232 no ACCESS request is sent, and the version still arrives exactly
                    // once.
                    Assert.Empty(console.Received("0901"));
                    Assert.Single(Events, e => e.StartsWith("version "));
                    // The port in use leaves the available list but stays in the full list.
                    Assert.DoesNotContain("COM11", _comm.AvailableSerialPorts);
                    Assert.Contains("COM11", _comm.AllSerialPorts);
                    lock (_config) Assert.DoesNotContain(_config, c => c.colTitle == "Connected To");
                }
            }
        }

        [Fact]
        public void NoConsoleAnsweringDisconnectsAfterTheDeadline()
        {
            _comm.Connect();
            // Disconnected comes first, then the status.
            Assert.True(ConsoleStandIn.WaitFor(() => Events.Any(e => e.StartsWith("status [") && e.EndsWith("] Timeout - No response received from Omnisport")), 13));
            Assert.Contains("disconnected", Events);
            Assert.False(_comm.IsConnected);
        }

        [Fact]
        public void ScoreboardPacketHoldsTheMeetAndAwardsStopOnceScored()
        {
            using (ConsoleStandIn console = ConnectOverNetwork())
            {
                _comm.UpdateTimingSystem(Globals.PacketTypeEnum.NEWDIVER);
                // This is type 0061 with update code 01 (NEWDIVER) and 858 characters of data; the
                // test expects two such packets and reads the second.
                Assert.True(ConsoleStandIn.WaitFor(() => console.Received("006101858").Count == 2));
                // Fields sit at fixed offsets and widths, so each check cuts an exact slice; names
                // and totals are right-aligned in their fields.
                string data = console.Received("006101858")[1].Substring(0, 858);
                Assert.Equal(" 3             Ann Lee    North Shore152.35 105            Forward 2 1/2 PikeB2.4", data.Substring(0, 81));
                Assert.Equal(" 3             Ann Lee    North Shore152.35 4             Bea Roe      East Side140.10", data.Substring(123, 86));
                Assert.Equal("             Women 1 Meter       1M 2  5AF", data.Substring(553, 42));
                Assert.Equal(" 1 12.25", data.Substring(711, 8));
                Assert.Equal(" *********", data.Substring(735, 10));
                Assert.Equal(" 2 4             Bea Roe      East Side140.105233              Back 1 1/2 TwistD2.0", data.Substring(767, 83));

                _comm.SetJudgeAward(3, 7.5f, true);
                // SetJudgeAward sends a 0062 packet at once: judge 03, four characters of data, "
                // 7.5".
                Assert.True(ConsoleStandIn.WaitFor(() => console.Received("006203004").Any(d => d.StartsWith(" 7.5"))));
                _comm.UpdateTimingSystem(Globals.PacketTypeEnum.DIVESCORED);
                Assert.True(ConsoleStandIn.WaitFor(() => console.Received("006102858").Count == 1));
                // Award slots start at offset 81 and are four characters each: judges 1 and 2 are
                // blank, and judge 3 holds " 7.5".
                Assert.Equal("         7.5", console.Received("006102858")[0].Substring(81, 12));
                _comm.SetJudgeAward(4, 8f, true);
                _comm.UpdateTimingSystem(Globals.PacketTypeEnum.UPDATED);
                Assert.True(ConsoleStandIn.WaitFor(() => console.Received("006106858").Count == 1));
                // After UPDATED, judge 4's slot follows as " 8.0", which makes 16 characters.
                Assert.Equal("         7.5 8.0", console.Received("006106858")[0].Substring(81, 16));
                // Judge 4's award was set after DIVESCORED and brought no 0062 packet, so only
                // judge 3's packet is there.
                Assert.Single(console.Received("0062"));
            }
        }

        [Fact]
        public void PacketsFromTheConsoleReachTheHost()
        {
            using (ConsoleStandIn console = ConnectOverNetwork())
            {
                // On connect, the console reports status 1 for each of judges 1 to 7.
                Assert.All(Enumerable.Range(1, 7), j => Assert.Contains(string.Format("judge status {0} 1", j), Events));

                console.Type("award 2 8.5");
                Assert.True(Saw("award 2 8.5"));
                console.Type("nak 01");
                Assert.True(Saw("error NAK Clock is running"));

                console.Type("tod 0.5");
                // A reading of 0.5 must bring no SET_TOD packet (0055) within two seconds, while 5
                // must bring exactly one.
                Assert.False(ConsoleStandIn.WaitFor(() => console.Received("0055").Any(), 2));
                console.Type("tod 5");
                Assert.True(ConsoleStandIn.WaitFor(() => console.Received("0055").Count == 1));
                string now = DateTime.Now.ToString("MM/dd/yyyy");
                // The SET_TOD data begins with the local date as MM/dd/yyyy.
                Assert.StartsWith(now, console.Received("0055")[0]);

                // A DIVE_JUDGE frame whose checksum does not add up is dropped.
                byte[] bad = Encoding.ASCII.GetBytes("\u000100640600004\u0002 9.000\u0004");
                using (UdpClient udp = new UdpClient()) udp.Send(bad, bad.Length, "127.0.0.1", 21101);
                Assert.False(ConsoleStandIn.WaitFor(() => Events.Any(e => e.StartsWith("award 6")), 2));
                // The dropped frame still appears among the received packets.
                Assert.Contains(_comm.ReceivedPackets, p => p.StartsWith("R <SOH>0064"));
            }
        }

        [Fact]
        public void DisconnectSendsResetWhileConnected()
        {
            using (ConsoleStandIn console = ConnectOverNetwork())
            {
                _comm.Disconnect();
                Assert.True(Saw("disconnected"));
                Assert.False(_comm.IsConnected);
                // The RESET packet, 0005, must reach the console once.
                Assert.True(ConsoleStandIn.WaitFor(() => console.Received("0005").Count == 1));
            }
        }

        [Fact]
        public void MessageHistoryPacketLogsAndConsoleState()
        {
            using (ConsoleStandIn console = ConnectOverNetwork())
            {
                console.Type("nak 03");
                Assert.True(Saw("error NAK Maximum value exceeded"));
                // Without DetailedLogging, the history keeps errors but not debug lines such as
                // the STARTUP request.
                List<string> plain = _comm.MessageHistory;
                Assert.Contains(plain, m => m.EndsWith("] NAK Maximum value exceeded"));
                Assert.DoesNotContain(plain, m => m.EndsWith("] Sending STARTUP request"));

                Assert.Contains(_comm.SentPackets, p => p.StartsWith("S <SOH>000200012<STX>127000000001"));
                Assert.Contains(_comm.ReceivedPackets, p => p.StartsWith("R <SOH>001000002<STX>11"));
                Assert.Equal("External", _comm.BatterySource);
                Assert.Equal("Full", _comm.BatteryLevel);
                Assert.Equal(5, _comm.EventNumberNumeric);
                Assert.Equal("3", _comm.EventRound);
                Assert.Equal(1, _comm.HeatNumber);

                // With DetailedLogging on, both debug lines and raw sent packets enter the
                // history.
                _comm.DetailedLogging = true;
                _comm.GetVersion();
                List<string> detailed = _comm.MessageHistory;
                Assert.Contains(detailed, m => m.EndsWith("] Sending VERSION request"));
                Assert.Contains(detailed, m => m.StartsWith("S <SOH>0900"));
                // Turning logging on later does not bring back the earlier STARTUP line, so debug
                // lines are kept only while logging is on.
                Assert.DoesNotContain(_comm.MessageHistory, m => m.EndsWith("] Sending STARTUP request"));
            }
        }
    }
}

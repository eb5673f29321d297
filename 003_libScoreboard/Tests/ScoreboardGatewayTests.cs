using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;

// The gateway keeps its server in a static field, and the tests share its ports: one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace libScoreboard.Tests
{
    /// <summary>
    /// A scoreboard display: a TcpClient on 127.0.0.1 that keeps the UTF-8 text of each SOH…EOT frame.
    /// </summary>
    internal sealed class Display : IDisposable
    {
        private readonly TcpClient _client = new TcpClient();
        /// <summary>
        /// The reader thread adds frames and the test reads them, so both sides lock.
        /// </summary>
        private readonly List<string> _frames = new List<string>();

        public Display(int port)
        {
            _client.Connect(IPAddress.Loopback, port);
            new Thread(() =>
            {
                StringBuilder frame = new StringBuilder();
                // UTF-8 decoding keeps accented names whole, even when the bytes of one character
                // arrive in two reads.
                StreamReader reader = new StreamReader(_client.GetStream(), Encoding.UTF8);
                char[] buffer = new char[4096];
                int count;
                // Closing the client makes Read fail, which ends this thread through the empty
                // catch.
                try
                {
                    while ((count = reader.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        frame.Append(buffer, 0, count);
                        for (int end; (end = frame.ToString().IndexOf('\u0004')) >= 0; frame.Remove(0, end + 1))
                        {
                            lock (_frames) _frames.Add(frame.ToString(0, end + 1));
                        }
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
        }

        public List<string> Frames { get { lock (_frames) return _frames.ToList(); } }

        /// <summary>
        /// The JSON of the frames received so far, each checked for its SOH and EOT.
        /// </summary>
        public List<JObject> Messages
        {
            get
            {
                Assert.All(Frames, f => Assert.True(f[0] == '\u0001' && f[f.Length - 1] == '\u0004'));
                // Strips the SOH and EOT and parses what lies between them.
                return Frames.Select(f => JObject.Parse(f.Substring(1, f.Length - 2))).ToList();
            }
        }

        public void Dispose() { _client.Close(); }
    }

    public class ScoreboardGatewayTests : IDisposable
    {
        /// <summary>
        /// The port where displays connect, and the port the announcement goes to.
        /// </summary>
        private const short ServerPort = 21600;
        private const short BeaconPort = 21601;
        private readonly cScoreboardGateway _gateway = new cScoreboardGateway();
        private readonly List<string> _events = new List<string>();

        public ScoreboardGatewayTests()
        {
            // The argument is the number of displays connected after the change.
            _gateway.OnClientConnected += n => Record("connected " + n);
            _gateway.OnClientDisconnected += n => Record("disconnected " + n);
            _gateway.OnTCPError += (code, message) => Record("tcp error " + code + " " + message);
        }

        public void Dispose() { _gateway.Disconnect(); }

        private void Record(string e) { lock (_events) _events.Add(e); }

        private List<string> Events { get { lock (_events) return _events.ToList(); } }

        private static bool WaitFor(Func<bool> condition)
        {
            // Polls for up to five seconds: 50 checks, 100 ms apart.
            for (int i = 0; i < 50 && !condition(); i++) Thread.Sleep(100);
            return condition();
        }

        /// <summary>
        /// Waits for the count given, so a second display passes 2.
        /// </summary>
        private Display ConnectDisplay(int connected)
        {
            Display display = new Display(ServerPort);
            Assert.True(WaitFor(() => Events.Contains("connected " + connected)));
            return display;
        }

        private void SendStartList()
        {
            _gateway.SetEventInfo("Women 1 Meter", 6, 5, 3, "1M");
            // Diver order 2 is added before order 1, and the start list keeps the order added.
            _gateway.AddStartListDiver("Ann", "Lee", 2, "NSC", "North Shore", "", "", "ann.png", "nsc.png");
            _gateway.AddStartListDiver("Kim", "Park", 1, "LHS", "Lake High", "Joy", "Park", "kim.png", "lhs.png");
            _gateway.SendStartList();
        }

        private void SendLeaderboard()
        {
            _gateway.InitializeLeaderboard(2);
            // The last two flags become iscut and dovethisround: this diver gives NO and YES, and
            // the next gives YES and NO.
            _gateway.AddLeaderboardDiver("Ann", "Lee", "NSC", "North Shore", "", "", 98.5f, 2, 1, false, true);
            _gateway.AddLeaderboardDiver("Bea", "Roe", "ESC", "East Side", "", "", 41f, 3, 2, true, false);
            _gateway.SendLeaderboard();
        }

        private void SendDiverOnBoard()
        {
            _gateway.SendDiverOnBoard("Bea", "Roe", "ESC", "East Side", "1M", 2, 41f, "201A", 1.5f, "Back Dive Straight", 3, "", "");
        }

        private void SendScoredDive()
        {
            // Judges 1 to 5 carry awards and 6 to 9 are zero, followed by the dive total 50.4 and
            // the running total 98.5.
            _gateway.SendScoredDive("Ann", "Lee", "NSC", "North Shore", "1M", 2, "105B", 2.4f, "Forward 2 1/2 Pike", 2, "", "",
                7f, 7.5f, 7f, 6.5f, 7f, 0f, 0f, 0f, 0f, 50.4f, 98.5f);
        }

        [Fact]
        public void ConnectScoreboardListensAndAnnouncesItself()
        {
            // Bound before ConnectScoreboard so the announcement sent to this port is caught.
            using (UdpClient beacon = new UdpClient(new IPEndPoint(IPAddress.Loopback, BeaconPort)))
            {
                _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table Zürich");
                Assert.True(_gateway.IsListening());
                // The gateway is listening but no display has joined yet, so it is not connected.
                Assert.False(_gateway.IsConnected());
                using (ConnectDisplay(1))
                {
                    Assert.True(_gateway.IsConnected());
                }

                // Waits up to seven seconds for an announcement instead of blocking forever.
                beacon.Client.ReceiveTimeout = 7000;
                IPEndPoint from = null;
                JObject announce = JObject.Parse(Encoding.UTF8.GetString(beacon.Receive(ref from)));
                Assert.Equal("melbeDex Server", (string)announce["name"]);
                Assert.Equal("1.0", (string)announce["version"]);
                Assert.Equal(JTokenType.Integer, announce["port"].Type);
                Assert.Equal(ServerPort, (int)announce["port"]);
                // Non-ASCII characters in the description arrive intact.
                Assert.Equal("Judges table Zürich", (string)announce["computerdesc"]);
                Assert.Equal(JTokenType.Array, announce["ip"].Type);
                // ip lists this computer's addresses as an array, without the loopback address.
                Assert.DoesNotContain("127.0.0.1", announce["ip"].Values<string>());
            }
        }

        [Fact]
        public void StartListNestsTheDiversInTheOrderAdded()
        {
            _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table");
            using (Display display = ConnectDisplay(1))
            {
                SendStartList();
                Assert.True(WaitFor(() => display.Frames.Count == 1));
                JObject list = display.Messages[0];
                Assert.Equal("startlist", (string)list["type"]);
                // numrounds must be a JSON number, not a string.
                Assert.Equal(JTokenType.Integer, list["numrounds"].Type);
                Assert.Equal(3, (int)list["numjudgeskeep"]);
                Assert.Equal(new[] { "Lee", "Park" }, list["divers"].Select(d => (string)d["lastname"]));
                // Each diver is a nested object, not a string that holds JSON.
                Assert.Equal(JTokenType.Object, list["divers"][1].Type);
                Assert.Equal(1, (int)list["divers"][1]["diverorder"]);
                Assert.Equal("Joy", (string)list["divers"][1]["partnerfirstname"]);
            }
        }

        [Fact]
        public void DiverOnBoardAndScoredDiveCarryTheirNumbers()
        {
            _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table");
            using (Display display = ConnectDisplay(1))
            {
                SendDiverOnBoard();
                SendScoredDive();
                Assert.True(WaitFor(() => display.Frames.Count == 2));
                // Diver on board goes out as type next, and a scored dive goes out as type prior.
                Assert.Contains("\"type\":\"next\",\"firstname\":\"Bea\"", display.Frames[0]);
                // Scores go out with two decimals (41.00), and the degree of difficulty with one
                // (1.5).
                Assert.Contains("\"currentround\":2,\"currentscore\":41.00,\"divenum\":\"201A\",\"divedd\":1.5,", display.Frames[0]);
                Assert.Contains("\"type\":\"prior\"", display.Frames[1]);
                Assert.Contains("\"divedd\":2.4,", display.Frames[1]);
                // Awards carry one decimal, so 7 becomes 7.0.
                Assert.Contains("\"awardj1\":7.0,\"awardj2\":7.5,\"awardj3\":7.0,\"awardj4\":6.5,", display.Frames[1]);
                Assert.Contains("\"divetotal\":50.40,\"runningtotal\":98.50}", display.Frames[1]);
            }
        }

        [Fact]
        public void MessagesAreJsonUnderACommaCultureAndKeepAccentedNames()
        {
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            // The German culture writes 1,5; the gateway must still write 1.5, or the JSON would
            // break.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table");
                using (Display display = ConnectDisplay(1))
                {
                    _gateway.SendDiverOnBoard("Zoë", "Müller", "ESC", "East Side", "1M", 2, 41f, "201A", 1.5f, "Back Dive Straight", 3, "", "");
                    SendScoredDive();
                    SendLeaderboard();
                    Assert.True(WaitFor(() => display.Frames.Count == 3));
                    List<JObject> messages = display.Messages;
                    Assert.Equal("Zoë Müller", (string)messages[0]["firstname"] + " " + (string)messages[0]["lastname"]);
                    Assert.Equal(1.5, (double)messages[0]["divedd"]);
                    Assert.Equal(7.5, (double)messages[1]["awardj2"]);
                    Assert.Equal(98.5, (double)messages[2]["divers"][0]["currentscore"]);
                }
            }
            finally
            {
                // Restores the culture so later tests on this thread are unaffected.
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void LeaderboardFlagsAreYesOrNo()
        {
            _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table");
            using (Display display = ConnectDisplay(1))
            {
                SendLeaderboard();
                Assert.True(WaitFor(() => display.Frames.Count == 1));
                JObject board = display.Messages[0];
                Assert.Equal("leader", (string)board["type"]);
                Assert.Equal(2, (int)board["currentround"]);
                Assert.Equal(new[] { "NO", "YES" }, board["divers"].Select(d => (string)d["iscut"]));
                Assert.Equal(new[] { "YES", "NO" }, board["divers"].Select(d => (string)d["dovethisround"]));
                // Here too the score has two decimals, followed by the rank.
                Assert.Contains("\"currentscore\":98.50,\"diverrank\":1,", display.Frames[0]);
            }
        }

        [Fact]
        public void LateDisplayGetsTheLatestOfEachMessage()
        {
            _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table");
            // Sent before any display connects; the gateway keeps the latest message of each type.
            SendScoredDive();
            SendLeaderboard();
            SendDiverOnBoard();
            SendStartList();
            // Sending the start list twice still gives a display only one start list.
            SendStartList();
            using (Display display = ConnectDisplay(1))
            {
                Assert.True(WaitFor(() => display.Frames.Count == 4));
                // The replay order is fixed (start list, diver on board, leaderboard, scored
                // dive), whatever order the messages were sent in.
                Assert.Equal(new[] { "startlist", "next", "leader", "prior" }, display.Messages.Select(m => (string)m["type"]));
            }
        }

        [Fact]
        public void JsonDataIsKeptPerType()
        {
            // Works without ConnectScoreboard; nothing is stored yet, so a known type gives null.
            Assert.Null(_gateway.GetJSONData("startlist"));
            // A type name the gateway does not know gives "UNKNOWN" rather than null.
            Assert.Equal("UNKNOWN", _gateway.GetJSONData("results"));
            SendStartList();
            SendDiverOnBoard();
            // Names are matched without regard to case, and NEXTDIVER maps to the "next" message.
            Assert.Equal("startlist", (string)JObject.Parse(_gateway.GetJSONData("StartList"))["type"]);
            Assert.Equal("next", (string)JObject.Parse(_gateway.GetJSONData("NEXTDIVER"))["type"]);
            Assert.Null(_gateway.GetJSONData("scoreddive"));
            Assert.Null(_gateway.GetJSONData("leaderboard"));
        }

        [Fact]
        public void DisplaysLeavingAndDisconnectAreCounted()
        {
            _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table");
            using (ConnectDisplay(1))
            {
                // The second display closes at once, which takes the count back to 1.
                using (ConnectDisplay(2)) { }
                Assert.True(WaitFor(() => Events.Contains("disconnected 1")));
                Assert.True(_gateway.IsConnected());

                _gateway.Disconnect();
                // Disconnect reports zero displays before it returns, so no wait is needed.
                Assert.Equal("disconnected 0", Events.Last());
                // Disconnect also stops the listener.
                Assert.False(_gateway.IsListening());
                Assert.False(_gateway.IsConnected());
            }
        }

        [Fact]
        public void ServerPortInUseIsReportedAsTcpError()
        {
            // Holds the server port on every interface so the gateway's listener cannot bind it.
            TcpListener taken = new TcpListener(IPAddress.Any, ServerPort);
            taken.Start();
            try
            {
                _gateway.ConnectScoreboard(BeaconPort, ServerPort, "Judges table");
                // The bind failure arrives as error code 9999 with a non-empty message, and
                // ConnectScoreboard does not throw.
                Assert.Contains(Events, e => e.StartsWith("tcp error 9999 ") && e.Length > "tcp error 9999 ".Length);
            }
            finally
            {
                taken.Stop();
            }
        }
    }
}

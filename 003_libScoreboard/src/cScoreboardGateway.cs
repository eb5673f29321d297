/*
 * Turns scoring data pushed by a COM host into JSON messages and delivers them over TCP to
 * connected displays, while a UDP beacon advertises the server so displays can find it.
 * ConnectScoreboard stores the ports, starts the TCP server and then a one-shot timer that re-arms
 * itself, so a beacon goes out about every five seconds, each on its own background thread. Start
 * lists and leaderboards are staged with SetEventInfo or InitializeLeaderboard, filled by repeated
 * Add calls, then serialized by their Send method; scored-dive and next-diver messages are built
 * directly from the arguments. Each of the four Send methods keeps its latest message as JSON text
 * and as UTF-8 bytes, and the bytes are replayed to every display that connects later. Disconnect
 * stops the beacon first, then the server.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace libScoreboard
{
    /// <summary>
    /// Staged leaderboard: InitializeLeaderboard creates it, AddLeaderboardDiver appends to
    /// Leaders, and SendLeaderboard reads CurrentRound and Leaders.
    /// </summary>
    public class Leaderboard
    {
        public string Type { get; set; }
        public short CurrentRound { get; set; }
        public List<LeaderDiver> Leaders { get; set; }
    }

    /// <summary>
    /// Staged start list: SetEventInfo fills the event fields and an empty Divers list,
    /// AddStartListDiver appends, SendStartList serializes.
    /// </summary>
    public class Startlist
    { 
            public string Type { get; set; }
            public string EventName { get; set; }
            public short NumRounds { get; set; }
            public short NumJudges { get; set; }
            public short NumJudgesKeep { get; set; }
            public string BoardLevels { get; set; }
            public List<StartlistDiver> Divers { get; set; }            
    }

    /// <summary>
    /// IsCut and DoveThisRound hold the text YES or NO, not a bool, and SendLeaderboard writes that
    /// text unchanged.
    /// </summary>
    public class LeaderDiver
    {
            public string FirstName { get; set; }
            public string LastName { get; set; }
            public string Teamname { get; set; }
            public string TeamAbbr { get; set; }
            public string PartnerFirstName { get; set; }
            public string PartnerLastName { get; set; }
            public short DiverOrder { get; set; }
            public float CurrentScore { get; set; }
            public short DiverRank { get; set; }
            public string IsCut { get; set; }
            public string DoveThisRound { get; set; }        
    }

    /// <summary>
    /// One start-list entry, kept in the order AddStartListDiver was called; DiverOrder is written
    /// out but never used to sort.
    /// </summary>
    public class StartlistDiver
    {
            public string FirstName { get; set; }
            public string LastName { get; set; }
            public string Teamname { get; set; }
            public string TeamAbbr { get; set; }
            public short DiverOrder { get; set; }
            public string PartnerFirstName { get; set; }
            public string PartnerLastName { get; set; }
            public string DiverImage { get; set; }
            public string TeamImage { get; set; }
    }

    /// <summary>
    /// Exposes the class to COM through iCommMethods only, since no class interface is generated,
    /// and publishes the events through iCommEvents, whose method names match the event names
    /// below.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(iCommEvents))]
    [Guid("9FA71AC4-FAD2-4E30-B8FB-817EE9009C17")]
    [ProgId("libScoreboard.cScoreboardGateway")]
    public class cScoreboardGateway : iCommMethods
    {
        public delegate void OnClientConnected_EventDelegate(short TotalClientsConnected);
        /// <summary>
        /// Raised after a new display has been sent the cached messages, with the count taken after
        /// that replay.
        /// </summary>
        public event OnClientConnected_EventDelegate OnClientConnected;

        public delegate void OnClientDisconnected_EventDelegate(short TotalClientsConnected);
        /// <summary>
        /// Also raised by Disconnect, where the server is already gone, so the count there is 0.
        /// </summary>
        public event OnClientDisconnected_EventDelegate OnClientDisconnected;

        public delegate void OnBeaconError_EventDelegate(string ErrorMEssage);
        /// <summary>
        /// Raised on the beacon's background thread, so handlers run off the caller's thread.
        /// </summary>
        public event OnBeaconError_EventDelegate OnBeaconError;

        public delegate void OnTCPError_EventDelegate(int ErrorCode, string ErrorMEssage);
        /// <summary>
        /// Carries the library's error code and description, or 9999 with the exception message
        /// when creating or starting the server throws.
        /// </summary>
        public event OnTCPError_EventDelegate OnTCPError;

        public delegate void OnUpdateConnectionCount_EventDelegate(short TotalClientsConnected);
        /// <summary>
        /// Raised on every timer tick, about every five seconds, even when the count has not
        /// changed.
        /// </summary>
        public event OnUpdateConnectionCount_EventDelegate OnUpdateConnectionCount;

        /// <summary>
        /// Both ports are set by ConnectScoreboard; being shorts, they can only hold values up to
        /// 32767.
        /// </summary>
        private short _serverport = 0;
        private short _beaconport = 0;
        /// <summary>
        /// Sent as computerdesc in every beacon.
        /// </summary>
        private string _compdesc;

                           
        /// <summary>
        /// Static, so one server is shared by every instance; null before CreateTCPServer and after
        /// ShutdownTCPServer, which is why every send and count checks it first.
        /// </summary>
        private static nsoftware.IPWorks.Tcpserver tcpserver = null;
        /// <summary>
        /// Tracks the beacon timer, not the TCP server: set when the timer starts, cleared when it
        /// is shut down.
        /// </summary>
        private bool _islistening = false;
        /// <summary>
        /// Changed only by the connect and disconnect handlers and by server creation and shutdown,
        /// so it holds the last known state, not a live check.
        /// </summary>
        private bool _isconnected = false;
        private bool _shuttingdown = false;
        /// <summary>
        /// Created on first use; ShutdownBroadcastTimer disposes and nulls it, so the next
        /// StartBroadcastTimer builds a new one.
        /// </summary>
        private System.Timers.Timer _broadcastTimer = null;

        /// <summary>
        /// Null until SetEventInfo runs; AddStartListDiver and SendStartList need it set.
        /// </summary>
        private Startlist _startlist = null;
        /// <summary>
        /// Null until InitializeLeaderboard runs; AddLeaderboardDiver and SendLeaderboard need it
        /// set.
        /// </summary>
        private Leaderboard _ldrboard = null;

        //Caching
        private string jsonStartlist = null;
        /// <summary>
        /// The JSON strings stay null until their Send method first runs, and GetJSONData returns
        /// them as they are.
        /// </summary>
        private string jsonLeaderboard = null;
        private string jsonNextDiver = null;
        private string jsonScoredDive = null;

        /// <summary>
        /// Cached bytes hold the bare JSON; the SOH/EOT frame is added each time they are sent.
        /// </summary>
        private byte[] cacheStartlist = null;
        private byte[] cacheNextDiver = null;
        private byte[] cacheScoredDive = null;
        private byte[] cacheLeaderboard = null;

        /// <summary>
        /// Starts nothing; ConnectScoreboard must be called before any message can reach a display.
        /// </summary>
        public cScoreboardGateway()
        {
            _isconnected = false;
            _islistening = false;
            _shuttingdown = false;
        }

        //Re-Useable Timer
        private void StartBroadcastTimer()
        {
            // The timer is created and wired only once and reused on later starts.
            if (_broadcastTimer == null)
            {                
                _broadcastTimer = new System.Timers.Timer();
                _broadcastTimer.Elapsed += OnBroadcastTimerTick;
                // With AutoReset off, each Start yields one Elapsed; the tick restarts the timer
                // when done, so the next tick comes 5000 ms after that restart and ticks never
                // overlap.
                _broadcastTimer.AutoReset = false;
                _broadcastTimer.Interval = 5000;
            }

            // The first beacon goes out only after the first 5000 ms, not at once.
            _broadcastTimer.Start();
            _islistening = true;
        }

        private void OnBroadcastTimerTick(Object sender, System.Timers.ElapsedEventArgs e)
        {
            // If ShutdownBroadcastTimer has already nulled the field, the tick skips both the stop
            // and the restart, so the beacon ends.
            if (_broadcastTimer != null)
                _broadcastTimer.Stop();

            // The beacon runs on its own background thread so socket work does not hold up the
            // timer thread and does not keep the process alive at exit.
            Thread thread = new Thread(() => Beacon(_serverport));
            thread.IsBackground = true;
            thread.Start();

            OnUpdateConnectionCount?.Invoke((short)GetNumberOfConnectedClients());

            if (_broadcastTimer != null)
                _broadcastTimer.Start();
        }

        /// <summary>
        /// Stops, disables, disposes and nulls the timer; any exception is swallowed so Disconnect
        /// still goes on to shut down the TCP server.
        /// </summary>
        private void ShutdownBroadcastTimer()
        {
            try
            {
                if (_broadcastTimer != null)
                {
                    _broadcastTimer.Stop();
                    _broadcastTimer.Enabled = false;
                    _broadcastTimer.Dispose();
                    _broadcastTimer = null;
                }
                _islistening = false;
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Sends one beacon datagram per call from a fresh UdpClient that is closed in the finally
        /// block whether or not the send succeeds.
        /// </summary>
        private void Beacon(int serverPort)
        {
            int brdPort = _beaconport;
            UdpClient beaconClient = new UdpClient();
            beaconClient.Client.Bind(new IPEndPoint(IPAddress.Any, 0)); //<-- Has to be this if we want a Broadcast Response

            // Each beacon builds its payload in its own writer, so two beacon threads never share one.
            nsoftware.IPWorks.Json json = new nsoftware.IPWorks.Json();
            json.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE";
            json.StartObject();
            json.PutProperty("name", "melbeDex Server", 2);
            json.PutProperty("version", "1.0", 2);
            // The port goes out with type 3, the kind this file uses for all numeric fields, while
            // text fields use 2.
            json.PutProperty("port", serverPort.ToString(), 3);
            json.PutProperty("computerdesc", _compdesc, 2);
            // The ip array lists every IPv4 address of each adapter that is up and is not
            // loopback; two such adapters give two entries, none gives an empty array.
            json.PutName("ip");
            json.StartArray();
            foreach (NetworkInterface addr in NetworkInterface.GetAllNetworkInterfaces())
            {
                // An adapter without IPv4, such as an IPv6 tunnel, has no IPv4 properties to read.
                if (addr.OperationalStatus == OperationalStatus.Up && addr.Supports(NetworkInterfaceComponent.IPv4))
                {
                    int currindex = addr.GetIPProperties().GetIPv4Properties().Index;
                    // The adapter's IPv4 index is compared with the loopback index so the
                    // local-only address is never advertised.
                    if (NetworkInterface.LoopbackInterfaceIndex != currindex)
                    {
                        foreach (var ua in addr.GetIPProperties().UnicastAddresses)
                        {
                            // Keeps IPv4 addresses only; IPv6 addresses on the same adapter are
                            // skipped.
                            if (ua.Address.AddressFamily == AddressFamily.InterNetwork)
                            {
                                json.PutValue(ua.Address.ToString(), 2);
                            }

                        }
                    }
                }
            }
            json.EndArray();
            json.EndObject();
            json.Flush();

            // OutputData is read only after Flush, once the object and array are closed.
            String payload = json.OutputData;
            try
            {
                Byte[] b = Encoding.UTF8.GetBytes(payload);
                // A failed send is reported through OnBeaconError instead of thrown, because this
                // runs on a background thread where an unhandled exception would end the process.
                // The address is the host's appSettings "libScoreboard.BeaconAddress", by default the
                // broadcast address.
                beaconClient.Send(b, b.Length, ConfigurationManager.AppSettings["libScoreboard.BeaconAddress"] ?? "255.255.255.255", brdPort);
            }
            catch (Exception exp)
            {
                OnBeaconError?.Invoke(exp.Message);
            }
            finally
            {
                beaconClient.Close();
            }
        }

        /// <summary>
        /// The server is created before the timer starts, so every beacon advertises a port already
        /// listening; if startup fails, OnTCPError is raised and the beacon still runs.
        /// </summary>
        public void ConnectScoreboard(short BroadcastPort, short ServerPort, string ComputerDesc)
        {
            _beaconport = BroadcastPort;
            _serverport = ServerPort;
            _compdesc = ComputerDesc;

            CreateTCPServer();
            StartBroadcastTimer();
        }
               
        private void CreateTCPServer()
        {            
            // A fresh server has no clients, so the connected flag starts false.
            _isconnected = false;
            try
            {
                tcpserver = new nsoftware.IPWorks.Tcpserver();
                // Handlers are attached before StartListening so no event from the server is
                // missed.
                tcpserver.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE"; tcpserver.OnConnectionRequest += Tcpserver_OnConnectionRequest;
                tcpserver.OnConnected += Tcpserver_OnConnected;
                tcpserver.OnDisconnected += Tcpserver_OnDisconnected;
                tcpserver.OnError += Tcpserver_OnError;
                tcpserver.Linger = false;
                tcpserver.LocalPort = _serverport;

                tcpserver.StartListening();
            }
            catch (Exception e)
            {
                // The fixed code 9999 sets startup failures apart from errors the library reports
                // through its OnError event.
                OnTCPError?.Invoke(9999, e.Message);
            }
        }

        /// <summary>
        /// Errors from Shutdown are ignored and the field is nulled regardless, so later sends and
        /// counts see no server.
        /// </summary>
        private void ShutdownTCPServer()
        {
            if (tcpserver != null)
            {
                try
                {
                    tcpserver.Shutdown();
                }
                catch (Exception) { }
                tcpserver = null;
            }
            _isconnected = false;
        }

        private void Tcpserver_OnError(object sender, nsoftware.IPWorks.TcpserverErrorEventArgs e)
        {
            OnTCPError?.Invoke(e.ErrorCode, e.Description);
        }

        private void Tcpserver_OnDisconnected(object sender, nsoftware.IPWorks.TcpserverDisconnectedEventArgs e)
        {
            // Recounts after the drop: with two displays connected and one leaving, the count is 1
            // and _isconnected stays true.
            short clientcount = (short)GetNumberOfConnectedClients();
            _isconnected = clientcount != 0;
            OnClientDisconnected?.Invoke(clientcount);
        }

        /// <summary>
        /// Replays in the order start list, next diver, leaderboard, scored dive; a type is sent
        /// only if its Send method has run, and only its latest message.
        /// </summary>
        private void Tcpserver_OnConnected(object sender, nsoftware.IPWorks.TcpserverConnectedEventArgs e)
        {
            //We just connected.  Send back full contents of cache!
            if(cacheStartlist != null) SendDataToOneClient(e.ConnectionId, cacheStartlist);
            if(cacheNextDiver != null) SendDataToOneClient(e.ConnectionId, cacheNextDiver);
            if(cacheLeaderboard != null) SendDataToOneClient(e.ConnectionId, cacheLeaderboard);
            if(cacheScoredDive != null) SendDataToOneClient(e.ConnectionId, cacheScoredDive);

            // Counted after the replay, so the event reports the new display as well.
            short clientcount = (short)GetNumberOfConnectedClients();
            _isconnected = clientcount != 0;
            OnClientConnected?.Invoke(clientcount);
        }

        /// <summary>
        /// Attached but empty, leaving each connection request as the component hands it over.
        /// </summary>
        private void Tcpserver_OnConnectionRequest(object sender, nsoftware.IPWorks.TcpserverConnectionRequestEventArgs e) { }

        /// <summary>
        /// Builds a message of type prior with all nine judge awards, whatever the event's judge
        /// count, then caches it and sends it to every connected display.
        /// </summary>
        public void SendScoredDive(
            string FirstName,
            string LastName,
            string TeamAbbr,
            string Teamname,
            string BoardLevel,
            short CurrentRound,
            string DiveNum,
            float DiveDD,
            string DiveDesc,
            short DiverOrder,
            string PartnerFirstName,
            string PartnerLastName,
            float AwardJ1,
            float AwardJ2,
            float AwardJ3,
            float AwardJ4,
            float AwardJ5,
            float AwardJ6,
            float AwardJ7,
            float AwardJ8,
            float AwardJ9,
            float DiveTotal,
            float RunningTotal)
        {      
            nsoftware.IPWorks.Json json = new nsoftware.IPWorks.Json();
            json.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE";
            json.StartObject();
            json.PutProperty("type", "prior", 2);
            json.PutProperty("firstname", FirstName, 2);
            json.PutProperty("lastname", LastName, 2);
            json.PutProperty("teamabbr", TeamAbbr, 2);
            json.PutProperty("teamname", Teamname, 2);
            json.PutProperty("boardlevel", BoardLevel, 2);
            json.PutProperty("currentround", CurrentRound.ToString(), 3);
            json.PutProperty("divenum", DiveNum, 2);
            // Invariant culture keeps a dot as the decimal mark whatever the host locale; a DD of
            // 3.2 goes out as 3.2 instead of 3,2 on a comma-decimal system.
            json.PutProperty("divedd", DiveDD.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("divedesc", DiveDesc, 2);
            json.PutProperty("diverorder", DiverOrder.ToString(), 3);
            json.PutProperty("partnerfirstname", PartnerFirstName, 2);
            json.PutProperty("partnerlastname", PartnerLastName, 2);
            json.PutProperty("awardj1", AwardJ1.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj2", AwardJ2.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj3", AwardJ3.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj4", AwardJ4.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj5", AwardJ5.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj6", AwardJ6.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj7", AwardJ7.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj8", AwardJ8.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("awardj9", AwardJ9.ToString("0.0", CultureInfo.InvariantCulture), 3);
            // Totals get two decimals: a DiveTotal of 67.2 goes out as 67.20.
            json.PutProperty("divetotal", DiveTotal.ToString("0.00", CultureInfo.InvariantCulture), 3);
            json.PutProperty("runningtotal", RunningTotal.ToString("0.00", CultureInfo.InvariantCulture), 3);
            json.EndObject();
            json.Flush();

            // The JSON text is kept for GetJSONData and the UTF-8 bytes are cached so the same
            // message can be replayed to displays that connect later.
            jsonScoredDive = json.OutputData;
            // Replaces the earlier scored dive, so only the latest one is replayed to new
            // displays.
            cacheScoredDive = Encoding.UTF8.GetBytes(jsonScoredDive);            
            // With no server or no connections nothing is sent, and the message is only cached.
            SendDataToAllClients(cacheScoredDive);
        }

        /// <summary>
        /// Builds a message of type next with the running score but no awards, then caches it and
        /// sends it to every connected display.
        /// </summary>
        public void SendDiverOnBoard(
            string FirstName,
            string LastName,
            string TeamAbbr,
            string Teamname,
            string BoardLevel,
            short CurrentRound,
            float CurrentScore,
            string DiveNum,
            float DiveDD,
            string DiveDesc,
            short DiverOrder,
            string PartnerFirstName,
            string PartnerLastName)
        {            
            nsoftware.IPWorks.Json json = new nsoftware.IPWorks.Json();
            json.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE";
            json.StartObject();
            json.PutProperty("type", "next", 2);
            json.PutProperty("firstname", FirstName, 2);
            json.PutProperty("lastname", LastName, 2);
            json.PutProperty("teamabbr", TeamAbbr, 2);
            json.PutProperty("teamname", Teamname, 2);
            json.PutProperty("boardlevel", BoardLevel, 2);
            json.PutProperty("currentround", CurrentRound.ToString(), 3);
            // Two decimals with a dot: a CurrentScore of 123.4 goes out as 123.40.
            json.PutProperty("currentscore", CurrentScore.ToString("0.00", CultureInfo.InvariantCulture), 3);
            json.PutProperty("divenum", DiveNum, 2);
            json.PutProperty("divedd", DiveDD.ToString("0.0", CultureInfo.InvariantCulture), 3);
            json.PutProperty("divedesc", DiveDesc, 2);
            json.PutProperty("diverorder", DiverOrder.ToString(), 3);
            json.PutProperty("partnerfirstname", PartnerFirstName, 2);
            json.PutProperty("partnerlastname", PartnerLastName, 2);
            json.EndObject();
            json.Flush();

            jsonNextDiver = json.OutputData;
            cacheNextDiver = Encoding.UTF8.GetBytes(jsonNextDiver);            
            SendDataToAllClients(cacheNextDiver);
        }

        /// <summary>
        /// Starts a new start list with an empty diver list, discarding divers added before;
        /// nothing is sent until SendStartList.
        /// </summary>
        public void SetEventInfo(string EventName, short NumRounds, short NumJudges, short NumJudgesToKeep, string BoardLevels)
        {            
            _startlist = new Startlist();
            _startlist.EventName = EventName;
            _startlist.NumRounds = NumRounds;
            _startlist.NumJudges = NumJudges;
            _startlist.NumJudgesKeep = NumJudgesToKeep;
            _startlist.BoardLevels = BoardLevels;
            _startlist.Divers = new List<StartlistDiver>();
        }

        /// <summary>
        /// SetEventInfo must have run first, or _startlist is null; entries are appended unchecked,
        /// so a diver added twice is sent twice.
        /// </summary>
        public void AddStartListDiver(string FirstName, string LastName, short DiverOrder, string TeamAbbr, string Teamname, string PartnerFirstname, string PartnerLastname, string DiverImage, string TeamImage)
        {            
            StartlistDiver sld = new StartlistDiver();
            sld.FirstName = FirstName;
            sld.LastName = LastName;
            sld.TeamAbbr = TeamAbbr;
            sld.Teamname = Teamname;
            sld.PartnerFirstName = PartnerFirstname;
            sld.PartnerLastName = PartnerLastname;
            sld.DiverOrder = DiverOrder;
            sld.DiverImage = DiverImage;
            sld.TeamImage = TeamImage;
            _startlist.Divers.Add(sld);
        }

        /// <summary>
        /// Needs SetEventInfo to have run; the divers go out in the order they were added.
        /// </summary>
        public void SendStartList()
        {            
            nsoftware.IPWorks.Json jDiverlist;

            nsoftware.IPWorks.Json json = new nsoftware.IPWorks.Json();
            json.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE";
            json.StartObject();
            json.PutProperty("type", "startlist", 2);
            json.PutProperty("eventname", _startlist.EventName, 2);
            json.PutProperty("numrounds", _startlist.NumRounds.ToString(), 3);
            json.PutProperty("numjudges", _startlist.NumJudges.ToString(), 3);
            json.PutProperty("numjudgeskeep", _startlist.NumJudgesKeep.ToString(), 3);
            json.PutProperty("boardlevels", _startlist.BoardLevels, 2);
            
            json.PutName("divers");
            json.StartArray();
            // An empty diver list yields an empty divers array.
            foreach (StartlistDiver diver in _startlist.Divers)
            {
                // Each diver is serialized by its own writer, and its finished object text is
                // inserted with type 0, unlike the 2 used for text fields.
                jDiverlist = new nsoftware.IPWorks.Json();
                jDiverlist.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE";
                jDiverlist.StartObject();
                jDiverlist.PutProperty("firstname", diver.FirstName, 2);
                jDiverlist.PutProperty("lastname", diver.LastName, 2);
                jDiverlist.PutProperty("teamabbr", diver.TeamAbbr, 2);
                jDiverlist.PutProperty("teamname", diver.Teamname, 2);
                jDiverlist.PutProperty("partnerfirstname", diver.PartnerFirstName, 2);
                jDiverlist.PutProperty("partnerlastname", diver.PartnerLastName, 2);
                jDiverlist.PutProperty("diverorder", diver.DiverOrder.ToString(), 3);
                jDiverlist.PutProperty("diverimage", diver.DiverImage, 2);
                jDiverlist.PutProperty("teamimage", diver.TeamImage, 2);
                jDiverlist.EndObject();
                jDiverlist.Flush();
                
                json.PutValue(jDiverlist.OutputData, 0);
            }
            json.EndArray();
            json.EndObject();
            json.Flush();

            jsonStartlist = json.OutputData;            
            cacheStartlist = Encoding.UTF8.GetBytes(jsonStartlist);     

            SendDataToAllClients(cacheStartlist);
        }

        /// <summary>
        /// Starts a new leaderboard with no leaders, discarding any added before.
        /// </summary>
        public void InitializeLeaderboard(short CurrentRound)
        {            
            _ldrboard = new Leaderboard();
            _ldrboard.Type = "leader";
            _ldrboard.CurrentRound = CurrentRound;
            _ldrboard.Leaders = new List<LeaderDiver>();
        }

        /// <summary>
        /// InitializeLeaderboard must have run first, or _ldrboard is null; true becomes YES and
        /// false becomes NO.
        /// </summary>
        public void AddLeaderboardDiver(string FirstName, string LastName, string TeamAbbr, string TeamName, string PartnerFirstName, string PartnerLastName, float CurrentScore, short DiverOrder, short DiverRank, bool IsCut, bool DoveThisRound)
        {            
            LeaderDiver ldd = new LeaderDiver();
            ldd.FirstName = FirstName;
            ldd.LastName = LastName;
            ldd.TeamAbbr = TeamAbbr;
            ldd.Teamname = TeamName;
            ldd.PartnerFirstName = PartnerFirstName;
            ldd.PartnerLastName = PartnerLastName;
            ldd.CurrentScore = CurrentScore;
            ldd.DiverOrder = DiverOrder;
            ldd.DiverRank = DiverRank;
            ldd.IsCut = IsCut ? "YES" : "NO";
            ldd.DoveThisRound = DoveThisRound ? "YES" : "NO";
            _ldrboard.Leaders.Add(ldd);
        }

        /// <summary>
        /// Writes the literal type leader and lists divers in the order they were added, not sorted
        /// by rank or score.
        /// </summary>
        public void SendLeaderboard()
        {            
            nsoftware.IPWorks.Json jLDiver;

            nsoftware.IPWorks.Json json = new nsoftware.IPWorks.Json();
            json.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE";
            json.StartObject();
            json.PutProperty("type", "leader", 2);
            json.PutProperty("currentround", _ldrboard.CurrentRound.ToString(), 3);
            json.PutName("divers");
            json.StartArray();
            foreach (LeaderDiver ldr in _ldrboard.Leaders)
            {
                jLDiver = new nsoftware.IPWorks.Json();
                jLDiver.RuntimeLicense = "YOUR_IPWORKS_RUNTIME_LICENSE";
                jLDiver.StartObject();
                jLDiver.PutProperty("firstname", ldr.FirstName, 2);
                jLDiver.PutProperty("lastname", ldr.LastName, 2);
                jLDiver.PutProperty("teamabbr", ldr.TeamAbbr, 2);
                jLDiver.PutProperty("teamname", ldr.Teamname, 2);
                jLDiver.PutProperty("partnerfirstname", ldr.PartnerFirstName, 2);
                jLDiver.PutProperty("partnerlastname", ldr.PartnerLastName, 2);
                jLDiver.PutProperty("diverorder", ldr.DiverOrder.ToString(), 3);
                jLDiver.PutProperty("currentscore", ldr.CurrentScore.ToString("0.00", CultureInfo.InvariantCulture), 3);
                jLDiver.PutProperty("diverrank", ldr.DiverRank.ToString(), 3);
                jLDiver.PutProperty("iscut", ldr.IsCut, 2);
                jLDiver.PutProperty("dovethisround", ldr.DoveThisRound, 2);
                jLDiver.EndObject();
                jLDiver.Flush();

                json.PutValue(jLDiver.OutputData, 0);
            }
            json.EndArray();
            json.EndObject();
            json.Flush();

            jsonLeaderboard = json.OutputData;            
            cacheLeaderboard = Encoding.UTF8.GetBytes(jsonLeaderboard);            
            SendDataToAllClients(cacheLeaderboard);
        }

        /// <summary>
        /// Counts only connections still marked Connected; with no server the result is 0.
        /// </summary>
        private int GetNumberOfConnectedClients()
        {
            int retval = 0;
            if ((tcpserver != null) && (tcpserver.Connections != null) && (tcpserver.Connections.Values.Count > 0))
            {
                foreach (nsoftware.IPWorks.Connection connection in tcpserver.Connections.Values)
                {
                    if (connection.Connected)
                    {
                        retval += 1;
                    }
                }
            }
            return retval;
        }

        /// <summary>
        /// Each message is framed as SOH (0x01), the UTF-8 JSON, then EOT (0x04), so a receiver can
        /// split the TCP stream into messages; a 100-byte payload becomes 102 bytes.
        /// </summary>
        private void SendDataToAllClients(byte[] datapacket)
        {
            // The frame is built once and the same array is sent to every connected display.
            if ((tcpserver != null) && (tcpserver.Connections != null) && (tcpserver.Connections.Values.Count != 0))
            {
                byte[] dp = new byte[datapacket.Length + 2];
                // Copying at offset 1 leaves byte 0 free for SOH.
                datapacket.CopyTo(dp, 1);
                dp[0] = 0x01; //SOH
                // GetUpperBound(0) is Length - 1, the slot after the payload.
                dp[dp.GetUpperBound(0)] = 0x04; //EOT     

                foreach (nsoftware.IPWorks.Connection connection in tcpserver.Connections.Values)
                {
                    if (connection.Connected)
                    {
                        tcpserver.Send(connection.ConnectionId, dp);
                    }
                }
            }
        }

        /// <summary>
        /// Frames and sends to the one connection with this id, and only if it is still connected;
        /// an unknown or dropped id sends nothing.
        /// </summary>
        private void SendDataToOneClient(string connectionID, byte[] datapacket)
        {
            if ((tcpserver != null) && (tcpserver.Connections != null) && (tcpserver.Connections.Values.Count != 0))
            {
                foreach (nsoftware.IPWorks.Connection connection in tcpserver.Connections.Values)
                {
                    if ((connection.ConnectionId == connectionID) && (connection.Connected))
                    {
                        byte[] dp = new byte[datapacket.Length + 2];
                        datapacket.CopyTo(dp, 1);
                        dp[0] = 0x01; //SOH
                        dp[dp.GetUpperBound(0)] = 0x04; //EOT     
                       
                        tcpserver.Send(connectionID, dp);
                        // Ids are matched one at a time, so the loop stops at the first match.
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Blocks the caller's thread: 0 only yields, -1 waits indefinitely, and other negative
        /// values make Thread.Sleep throw.
        /// </summary>
        public void PauseProcess(short DurationInMil)
        {            
            Thread.Sleep(DurationInMil);
        }

        /// <summary>
        /// The timer is stopped before the server so no beacon advertises a server that is being
        /// shut down.
        /// </summary>
        public void Disconnect()
        {            
            _shuttingdown = true;
            ShutdownBroadcastTimer();
            ShutdownTCPServer();
            // The server is already null here, so the count reported is 0.
            OnClientDisconnected?.Invoke((short)GetNumberOfConnectedClients());
        }

        /// <summary>
        /// Returns the state recorded by the last connect, disconnect or shutdown, not a fresh
        /// count.
        /// </summary>
        public bool IsConnected()
        {
            return _isconnected;
        }

        /// <summary>
        /// Reports whether the beacon timer is running; the TCP server may have failed to start
        /// while this is still true.
        /// </summary>
        public bool IsListening()
        {
            return _islistening;
        }

        /// <summary>
        /// Matching is case-insensitive through ToUpper, so leaderboard and LeaderBoard both work;
        /// a known type not yet sent returns null, and any other name returns UNKNOWN.
        /// </summary>
        public string GetJSONData(string sType)
        {
            string outdata = string.Empty;
            switch (sType.ToUpper())
            {
                case "LEADERBOARD":
                    outdata = jsonLeaderboard;
                    break;

                case "STARTLIST":
                    outdata = jsonStartlist;
                    break;

                case "SCOREDDIVE":
                    outdata = jsonScoredDive;
                    break;

                case "NEXTDIVER":
                    outdata = jsonNextDiver;
                    break;

                default:
                    outdata = "UNKNOWN";
                    break;
            }

            return outdata;
        }
    }
}

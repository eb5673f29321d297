/*
 * Runs a diving scoreboard link to a timing console over a serial or network transport object,
 * building fixed-width framed text packets and parsing framed byte replies. Connect picks the
 * transport and wires its events. An ACCESS exchange, a STARTUP request and the arrival of
 * battery, event/heat and dive-config replies lead to SET_JUDGES and a heartbeat timer; after
 * three heartbeats the first scoreboard packet and a version request go out and the link counts as
 * connected, while a 10 s timeout timer tears the attempt down if that point is not reached. Host
 * calls fill shared diver, leaderboard, event and award state that every scoreboard packet
 * serialises, and replies update judge status, awards, battery, event and clock data and surface
 * through events. Timer ticks and receive callbacks run on other threads and share the message and
 * packet logs under a lock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;
using System.Threading;
using System.Timers;
using ZylSoft.Serial;

namespace libPrivifen
{
    /// <summary>
    /// Holds at most one transport at a time in comobject: Connect replaces it and Disconnect
    /// releases it. Most setters assume state that starts empty. _event stays null until
    /// SetEventInformation, and _curdiver and _nextdiver stay null until CurrentNextDiver.
    /// Leaderboard and overtake slots stay null until AddLeaderboardDiver and SetOvertakePosition
    /// fill them. A scoreboard packet built before those calls throws.
    /// </summary>
    public class cPrivifenComm
    {
        // *********************** Scoreboard Class definition *****************************/


        public delegate void ErrorMessageEventDelegate(string sErrorMessage);
        /// <summary>
        /// Raised only from the two-argument AddErrorMessage with isDebug false, and carries the
        /// message without its time stamp.
        /// </summary>
        public event ErrorMessageEventDelegate ErrorMessage;

        public delegate void StatusMessageEventDelegate(string sStatusMessage);
        /// <summary>
        /// Carries time-stamped lines. The one-argument logging overloads raise it only with
        /// detailed logging on; the two-argument overloads raise it whenever they keep the entry.
        /// </summary>
        public event StatusMessageEventDelegate StatusMessage;

        //raise event when the version has been retrieved from the Omnisport
        public delegate void VersionNumberEventDelegate(string sVersionNumber);
        /// <summary>
        /// Raised from Process_VERSION with the trimmed version text, or with a fallback sentence
        /// when the reply held none.
        /// </summary>
        public event VersionNumberEventDelegate VersionNumber;

        /// <summary>
        /// Raised once per judge listed in a judge status reply, with judge numbers counted from 1.
        /// </summary>
        public event EventHandler<JudgeStatusEventArgs> JudgeStatus;
        /// <summary>
        /// Raised after a judge pad award has been stored; an award whose judge number throws on
        /// storing raises nothing.
        /// </summary>
        public event EventHandler<AwardEventArgs> ReceiveAward;
        /// <summary>
        /// Raised by the heartbeat tick once the first scoreboard packet and the version request
        /// have gone out, not when the transport itself connects.
        /// </summary>
        public event EventHandler Connected;
        /// <summary>
        /// Raised at the end of every Disconnect call, including the one the connection timeout
        /// makes.
        /// </summary>
        public event EventHandler Disconnected;
        /// <summary>
        /// Forwarded unchanged from the transport's own ErrorConnecting event.
        /// </summary>
        public event EventHandler ErrorConnecting;

        /// <summary>
        /// Carries the list of settings decoded from a dive-config reply; it is raised on the
        /// receive thread.
        /// </summary>
        public event EventHandler<DiveConfigEventArgs> DiveConfigInfo;

        #region class variables

        /// <summary>
        /// Cleared by Connect and Disconnect and set from the version reply.
        /// </summary>
        private string _omniVersion = string.Empty;

        /// <summary>
        /// Ten slots indexed by board position minus one. Elements start null and GetDataString
        /// dereferences all ten, so they must be filled through AddLeaderboardDiver before any
        /// scoreboard packet is built.
        /// </summary>
        private cLeaderboard[] _leader = new cLeaderboard[10];
        /// <summary>
        /// Three overtake slots indexed by position minus one. Like _leader they start null and
        /// every slot is read when a scoreboard packet is built.
        /// </summary>
        private cLeaderboard[] _overtake = new cLeaderboard[3];

        /// <summary>
        /// The active transport. It is null before Connect and after Disconnect, and SendPacket
        /// sends only while it is non-null and reports IsConnected.
        /// </summary>
        private iObdeniaComObjects comobject = null;  //class to handle the communication with the timer

        /// <summary>
        /// Counts heartbeats sent before the first scoreboard packet; the tick that brings it to 3
        /// sends that packet and resets it to 0.
        /// </summary>
        private int _heartbeatcounter = 0;
        /// <summary>
        /// Cleared by Comobject_Connected and set once per connection by the heartbeat tick after
        /// the first scoreboard packet, which also stops _heartbeatcounter from growing.
        /// </summary>
        private bool _initialCurrentDiverPacketSent = false;
        /// <summary>
        /// True from Comobject_Connected until ConnectingResponseCheck has seen all three startup
        /// replies. The battery, event/heat and dive-config handlers only call that check while it
        /// is set.
        /// </summary>
        private bool _connectingtoTimer = false;
        /// <summary>
        /// Set by Process_BATTERY, Process_EVENT_HEAT and Process_DIVE_CONFIG. They are cleared
        /// together when the handshake moves on or a new connection starts.
        /// </summary>
        private bool _gotbatterypacket = false;
        private bool _goteventheatpacket = false;
        private bool _gotdiveconfigpacket = false;
        /// <summary>
        /// _heartbeatsent marks a heartbeat as outstanding. _gotacknak and _gotjudgestatus are set
        /// by ACK/NAK and judge status replies only while it is true, and the next heartbeat waits
        /// for both.
        /// </summary>
        private bool _heartbeatsent = false;
        private bool _gotacknak = false;
        private bool _gotjudgestatus = false;

        /// <summary>
        /// Raw sent and received packet lines, each capped at _maxPacketHistoryLength entries by
        /// dropping the oldest. Connect swaps in new empty lists.
        /// </summary>
        private List<string> _sentpackets = new List<string>();
        private List<string> _rcvdpackets = new List<string>();
        private int _maxPacketHistoryLength = 200;

        /// <summary>
        /// Single character taken from byte 13 of a matching ACCESS reply; the network transport
        /// shows it in the dive-config list.
        /// </summary>
        private string _sOmniTimerID = string.Empty;
        public string OmniTimerID { get { return _sOmniTimerID; } }

        /// <summary>
        /// Dotted address rebuilt from the ACCESS reply, or emptied when parsing that reply throws.
        /// </summary>
        private string _omniIPAddress = string.Empty;
        private string _appIPaddress = string.Empty;

        /// <summary>
        /// 99 means nothing reported yet. The BatterySource and BatteryLevel properties map 0 and 1
        /// to words and show every other value as Unknown.
        /// </summary>
        private int _ibatterysource = 99;
        private int _ibatterylevel = 99;

        /// <summary>
        /// General and error log entries. Each entry remembers whether it was logged as debug,
        /// which decides whether MessageHistory shows it without detailed logging.
        /// </summary>
        private List<cStatusMessages> _msgHistory = new List<cStatusMessages>();
        private List<cStatusMessages> _errorMsgs = new List<cStatusMessages>();
        // Guards the message, error and packet logs, which timer and receive threads write while
        // the host reads MessageHistory.
        private readonly object _historyLock = new object();
        /// <summary>
        /// Trimming happens after adding, once the count reaches the cap, so the lists settle at
        /// 999 and 199 entries.
        /// </summary>
        private int _maxmsghistory = 1000;
        private int _maxerrorhistory = 200;

        /// <summary>
        /// Diver state that every scoreboard packet reads. _partner stays null unless set
        /// elsewhere, and a null partner is sent as blanks.
        /// </summary>
        private cCurrentNextDiver _curdiver;
        private cCurrentNextDiver _nextdiver;
        private cCurrentNextDiver _partner;
        private cEventInfo _event;

        /// <summary>
        /// One active flag per judge, filled from judge status replies. A reply listing more than
        /// 18 judges throws inside ProcessPacket and is logged there.
        /// </summary>
        private bool[] _judgestatus = new bool[18];
        /// <summary>
        /// Index is judge number minus one, and null means no award to show. Judges 1 to 9 and 10
        /// to 11 go into two separate places in the scoreboard packet.
        /// </summary>
        private float?[] _awards = new float?[11];

        private Globals.PacketTypeEnum _lastupdate;

        private Globals.ConnectionTypeEnum _conntype;
        private string _sCOMPort;
        private string _computeripaddress;

        /// <summary>
        /// Event and heat fields decoded from the event/heat reply and exposed through the
        /// read-only properties below.
        /// </summary>
        private string _seventnumber = string.Empty;
        private string _round = string.Empty;

        /// <summary>
        /// When true, debug-level entries are kept and raised, and MessageHistory also includes the
        /// raw packet logs.
        /// </summary>
        private bool _bdetailedLogging = false;

        /// <summary>
        /// Becomes true only in the heartbeat tick after the handshake completes. The connection
        /// timeout tick disconnects while it is still false.
        /// </summary>
        private bool _isconnected = false;
        private int _ieventnumber = 0;
        private int _heatnumber = 0;

        /// <summary>
        /// Set by the scored, balk, failed and abort updates and cleared by a new diver. While set,
        /// SetJudgeAward stores awards but does not send them.
        /// </summary>
        private bool _diveWasScored = false;

        /// <summary>
        /// Both timers raise Elapsed on thread pool threads, so their handlers run alongside the
        /// transport's receive callbacks.
        /// </summary>
        System.Timers.Timer timeout;
        System.Timers.Timer heartbeat;
        // Guards the heartbeat field, which Connect and Disconnect clear on another thread while a
        // tick may be using it.
        private readonly object _heartbeatLock = new object();
        #endregion

        /// <summary>
        /// The field initialisers already create these lists, and Connect replaces them again
        /// before each connection.
        /// </summary>
        public cPrivifenComm()
        {
            _sentpackets = new List<string>();
            _rcvdpackets = new List<string>();


        }

        #region debug/status info

        public int EventNumberNumeric { get { return _ieventnumber;} }
        public string EventNumberString { get { return _seventnumber; } }
        public string EventRound { get { return _round; } }

        public bool DiveWasScored { get { return _diveWasScored; } }

        public int HeatNumber { get { return _heatnumber; } }

        /// <summary>
        /// Write-only switch read by the logging overloads and by MessageHistory.
        /// </summary>
        public bool DetailedLogging { set { _bdetailedLogging = value; } }

        /// <summary>
        /// 0 and 1 map to words; the initial 99 and any other value read as Unknown.
        /// </summary>
        public string BatterySource { get { string sresult = "Unknown";  switch (_ibatterysource) { case 0: sresult = "Battery"; break; case 1: sresult = "External"; break; } return sresult; } }
        public string BatteryLevel { get { string sresult = "Unknown"; switch (_ibatterylevel) { case 0: sresult = "Low"; break; case 1: sresult = "Full"; break; } return sresult; } }

        /// <summary>
        /// Returns the live list, not a copy. Timer and receive threads append to it under
        /// _historyLock, and Connect replaces the field with a new list.
        /// </summary>
        public List<string> SentPackets { get { return _sentpackets; } }
        public List<string> ReceivedPackets { get { return _rcvdpackets; } }

        public string OmniIPAddress { get { return _omniIPAddress; } }
        public string ComputerIPAddress { set { _computeripaddress = value; } }
        public string AppIPAddress { get { return _appIPaddress; } set { _appIPaddress = value; } }
        public Globals.ConnectionTypeEnum ConnectionType { get { return _conntype; } set { _conntype = value; } }
        public bool IsConnected { get { return _isconnected; } }
        public string COMPort { get { return _sCOMPort; } set { _sCOMPort = value; } }

        /// <summary>
        /// Lists only the ports the serial library reports as free, formatted as COM followed by
        /// the port's numeric value. Any exception yields an empty list instead of propagating.
        /// </summary>
        public List<string> AvailableSerialPorts
        {
            get
            {
                List<string> ports = new List<string>();
                try
                {
                    SerialCommPort[] existingports = SerialPort.GetExistingCommPorts();
                    if (existingports.Count() != 0)
                    {
                        foreach (SerialCommPort port in existingports)
                        {
                            if (SerialPort.IsCommPortAvailable(port)) { ports.Add(string.Format("COM{0}", (int)port)); }
                        }
                    }
                }
                catch (Exception)
                {
                    ports = new List<string>();
                }
                return ports;
            }
        }

        /// <summary>
        /// Same enumeration as AvailableSerialPorts without the availability test, so ports already
        /// open elsewhere are included.
        /// </summary>
        public List<string> AllSerialPorts
        {
            get
            {
                List<string> ports = new List<string>();
                try
                {
                    SerialCommPort[] existingports = SerialPort.GetExistingCommPorts();
                    if (existingports.Count() != 0)
                    {
                        foreach (SerialCommPort port in existingports)
                        {
                            ports.Add(string.Format("COM{0}", (int)port));
                        }
                    }
                }
                catch (Exception)
                {
                    ports = new List<string>();
                }
                return ports;
            }
        }

        /// <summary>
        /// Builds a new list under _historyLock, so callers get a snapshot they can keep while
        /// logging continues.
        /// </summary>
        public List<string> MessageHistory
        {
            get
            {
                List<string> results = new List<string>();
                lock (_historyLock)
                {
                    // Without detailed logging only entries logged with isDebug false appear. The
                    // one-argument logging overloads store their entries as debug, so those lines
                    // show up only in the detailed view.
                    if (_bdetailedLogging == false)
                    {
                        if (_msgHistory.Count() != 0)
                        {
                            results.AddRange(_msgHistory.Where(a=>a.IsDebug==false).Select(m => m.StatusMessage).ToList());
                        }

                        if (_errorMsgs.Count() != 0)
                        {
                            results.AddRange(_errorMsgs.Where(a=>a.IsDebug==false).Select(e => e.StatusMessage).ToList());
                        }
                    }
                    else
                    {
                        if (_msgHistory.Count() != 0)
                        {
                            results.AddRange(_msgHistory.Select(m => m.StatusMessage).ToList());
                        }

                        if (_errorMsgs.Count() != 0)
                        {
                            results.AddRange(_errorMsgs.Select(e => e.StatusMessage).ToList());
                        }

                        // The detailed view adds the raw packet lists. Each packet was also logged
                        // as a time-stamped status line, so it appears twice.
                        if (_sentpackets.Count() != 0)
                        {
                            results.AddRange(_sentpackets);
                        }

                        if (_rcvdpackets.Count() != 0)
                        {
                            results.AddRange(_rcvdpackets);
                        }

                    }
                }

                if (results.Count()!=0)
                {
                    // Sorted as text: time-stamped lines fall in time order within one day, while
                    // packet-list lines, which carry no stamp, sort by their content.
                    results.Sort();
                }
                return results;
            }
        }

        /// <summary>
        /// Stores the entry as debug, passing true where the two-argument overload passes isDebug,
        /// so it is hidden from the non-detailed history. It raises StatusMessage only with
        /// detailed logging on and never raises ErrorMessage.
        /// </summary>
        private void AddErrorMessage(string errorMsg)
        {
            string smsg = string.Format("[{0}] ERROR: {1}", DateTime.Now.ToString("HH:mm:ss.fff"), errorMsg);
            lock (_historyLock)
            {
                _errorMsgs.Add(new cStatusMessages(true, smsg));
                // Count reaches the cap right after an add, so at most _maxerrorhistory minus one
                // entries remain.
                if (_errorMsgs.Count() >= _maxerrorhistory) { _errorMsgs.RemoveAt(0); }
            }
            // Every logging call pauses the calling thread for 20 ms, whether that thread is the
            // host, a timer tick or the receive callback.
            Thread.Sleep(20);
            if (_bdetailedLogging) { OnStatusMessage(smsg); }
        }

        /// <summary>
        /// Debug entries are dropped entirely unless detailed logging is on. A kept entry always
        /// raises StatusMessage with its stamp, and a non-debug one also raises ErrorMessage with
        /// the unstamped text.
        /// </summary>
        private void AddErrorMessage(string newMsg, bool isDebug)
        {
            if (_bdetailedLogging || isDebug == false)
            {
                string errorMsg = string.Format("[{0}] {1}", DateTime.Now.ToString("HH:mm:ss.fff"), newMsg);
                lock (_historyLock)
                {
                    _errorMsgs.Add(new cStatusMessages(isDebug, errorMsg));
                    if (_errorMsgs.Count() >= _maxerrorhistory) { _errorMsgs.RemoveAt(0); }
                }

                Thread.Sleep(20);
                OnStatusMessage(errorMsg);
                if (isDebug == false) { OnErrorMessage(newMsg); }
            }
        }

        /// <summary>
        /// Always stores the entry as debug and always sleeps, even when detailed logging is off.
        /// SendPacket makes four of these calls per packet on a live link, which costs at least 80
        /// ms.
        /// </summary>
        private void AddStatusMessage(string newMsg)
        {
            string stat = string.Format("[{0}] {1}", DateTime.Now.ToString("HH:mm:ss.fff"), newMsg);
            lock (_historyLock)
            {
                _msgHistory.Add(new cStatusMessages(true, stat));
                if (_msgHistory.Count() >= _maxmsghistory) { _msgHistory.RemoveAt(0); }
            }

            Thread.Sleep(20);
            if (_bdetailedLogging)  {OnStatusMessage(stat); }
        }

        /// <summary>
        /// Same filtering as the two-argument AddErrorMessage, but it raises only StatusMessage.
        /// </summary>
        private void AddStatusMessage(string newMsg, bool isDebug)
        {
            if (_bdetailedLogging || isDebug == false)
            {
                string stat = string.Format("[{0}] {1}", DateTime.Now.ToString("HH:mm:ss.fff"), newMsg);
                lock (_historyLock)
                {
                    _msgHistory.Add(new cStatusMessages(isDebug, stat));
                    if (_msgHistory.Count() >= _maxmsghistory) { _msgHistory.RemoveAt(0); }
                }

                Thread.Sleep(20);
                OnStatusMessage(stat);
            }
        }




        #endregion

        #region timers and timer events

        /// <summary>
        /// Creates the one-shot 10 s timer only once and reuses it until
        /// DisposeConnectionTimeoutTimer nulls it. Comobject_RequestAccess and Comobject_Connected
        /// both call it.
        /// </summary>
        private void StartConnectionTimeoutTimer()
        {
            if (timeout == null)
            {
                timeout = new System.Timers.Timer();
                timeout.Elapsed += new ElapsedEventHandler(OnConnectionTimeoutTimerTick);
                timeout.AutoReset = false;
                //sets the initial timeout to 10 seconds
                timeout.Interval = 10000;
            }
            timeout.Start();

        }

        /// <summary>
        /// Nulls the field after disposing, so the next StartConnectionTimeoutTimer creates a fresh
        /// timer. It is called from Connect, Disconnect, the timeout tick itself and the heartbeat
        /// tick once connected.
        /// </summary>
        private void DisposeConnectionTimeoutTimer()
        {
            try
            {
                if (timeout != null)
                {
                    timeout.Stop();
                    timeout.Enabled = false;
                    timeout.Dispose();
                    timeout = null;
                }
            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("DisposeConnectionTimeoutTimer - error stopping connection timeout timer: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Called on the receive thread after each of the three startup replies, and it acts only
        /// when all three have arrived while still connecting. SET_JUDGES uses _event's judge
        /// count, so SetEventInformation must have run before connecting. With _event null the
        /// count lookup throws into the catch after the flags are cleared, and the attempt is left
        /// to the timeout.
        /// </summary>
        private void ConnectingResponseCheck()
        {
            try
            {
                if (comobject != null && comobject.IsConnected)
                {
                    AddStatusMessage("in ConnectingResponseCheck 1",true);
                    if (_connectingtoTimer && _gotbatterypacket && _gotdiveconfigpacket && _goteventheatpacket)
                    {
                        AddStatusMessage("in ConnectingResponseCheck 2",true);
                        // Clearing the flags first means a repeated startup reply cannot send
                        // SET_JUDGES or start the heartbeat a second time.
                        _connectingtoTimer = false;
                        _gotbatterypacket = false;
                        _gotdiveconfigpacket = false;
                        _goteventheatpacket = false;

                        if (_event==null) {AddStatusMessage("_event is null", true);}
                        AddStatusMessage(string.Format("Sending SET_JUDGES request for {0} judges", _event.NumJudges), true);

                        cR_GUI_SET_JUDGES pkt = new cR_GUI_SET_JUDGES(_event.NumJudges);
                        // SET_JUDGES goes out first, then after a 100 ms pause the heartbeat timer
                        // starts the next stage of the handshake.
                        SendPacket(pkt.GetDataString());
                        Thread.Sleep(100);
                        StartHeartbeatTimer();
                    }
                }
            }
            catch (Exception ex)
            {
                AddErrorMessage(String.Format("Error in ConnectingResponseCheck {0}",ex.Message));

            }
        }

        /// <summary>
        /// Fires once, 10 s after it was armed. If the heartbeat tick has not set _isconnected by
        /// then, the whole attempt is torn down; otherwise the timer is just released.
        /// </summary>
        private void OnConnectionTimeoutTimerTick(object sender, ElapsedEventArgs e)
        {
            if (_isconnected==false)
            {
                //didn't get a response
                AddStatusMessage("OnConnectionTimeoutTimerTick - Disconnecting timer");
                // Disconnect also disposes this timer from inside its own Elapsed handler and
                // raises Disconnected before the timeout line is logged.
                Disconnect();
                AddStatusMessage("Timeout - No response received from Omnisport",false);
            }
            else
            {
               DisposeConnectionTimeoutTimer();
            }

        }

        /// <summary>
        /// Creates a 300 ms auto-reset timer only when none exists. Connect and Disconnect dispose
        /// it, so each connection starts at 300 ms. Resetting the counter and _heartbeatsent makes
        /// the first tick send a heartbeat without waiting for replies.
        /// </summary>
        private void StartHeartbeatTimer()
        {
            if (heartbeat == null)
            {
                heartbeat = new System.Timers.Timer();
                heartbeat.Elapsed += new ElapsedEventHandler(OnHeartbeatTimerTick);
                heartbeat.AutoReset = true;
                //sets the initial timeout to 300 ms
                heartbeat.Interval = 300;

            }
            AddStatusMessage("Starting hearbeat timer",true);
            _heartbeatcounter = 0;
            _heartbeatsent = false;
            heartbeat.Start();

        }

        /// <summary>
        /// The field is swapped out under _heartbeatLock, so a tick running at the same time sees
        /// null and does not restart a timer that is being disposed.
        /// </summary>
        private void DisposeHeartbeatTimer()
        {
            try
            {
                System.Timers.Timer stopped;
                lock (_heartbeatLock) { stopped = heartbeat; heartbeat = null; }
                if (stopped != null)
                {
                    stopped.Stop();
                    stopped.Enabled = false;
                    stopped.Dispose();
                    AddStatusMessage("HEARTBEAT stopped", true);
                }
            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("DisposeHeartbeatTimer - error stopping HEARTBEAT: {0}", ex.Message));
            }
        }

        /// <summary>
        /// Each tick may sleep and send several packets. Stopping the auto-reset timer first keeps
        /// a second tick from starting on another pool thread meanwhile.
        /// </summary>
        private void OnHeartbeatTimerTick(Object source, ElapsedEventArgs e)
        {
            lock (_heartbeatLock) { if (heartbeat!=null) { heartbeat.Stop(); } }

            if (comobject != null && comobject.IsConnected)
            {

                // Trace: tick 1 sends a heartbeat and the counter becomes 1. A later tick sends
                // only after both an ACK or NAK and a judge status reply have arrived for the
                // previous one, so slow replies simply skip 300 ms ticks. The tick that sends the
                // third heartbeat sees the counter at 3 and sends the first scoreboard packet as
                // well.
                if (_heartbeatsent == false || (_heartbeatsent == true && _gotacknak == true && _gotjudgestatus == true))
                {
                    if (_initialCurrentDiverPacketSent == false) { _heartbeatcounter++; }
                    _heartbeatsent = true;
                    _gotacknak = false;
                    _gotjudgestatus = false;
                    AddStatusMessage("OnHeartbeatTimerTick - Sending HEARTBEAT", true);
                    cR_GUI_HEARTBEAT pkt = new cR_GUI_HEARTBEAT();
                    SendPacket(pkt.GetDataString());
                }

                // First-connection block: a NEWDIVER scoreboard from the current host state, a
                // switch to 3 s heartbeats, a version request, and then the connected state and
                // event.
                if (_heartbeatcounter >= 3 && _initialCurrentDiverPacketSent == false)
                {
                    Thread.Sleep(100);
                    // Built from the current host state, so the diver, event and leaderboard
                    // setters must have run. Otherwise GetDataString throws from inside this tick
                    // and nothing after it runs.
                    cR_GUI_DIVE_SCOREBOARD pkt2 = new cR_GUI_DIVE_SCOREBOARD((int)Globals.PacketTypeEnum.NEWDIVER);
                    pkt2.EventInfo = _event;
                    pkt2.CurrentDiver = _curdiver;
                    pkt2.NextDiver = _nextdiver;
                    pkt2.Leaderboard = _leader;
                    pkt2.OvertakeInfo = _overtake;
                    pkt2.JudgeAwards = _awards;
                    pkt2.SynchroPartner = _partner;

                    // Mirrors UpdateTimingSystem's NEWDIVER bookkeeping for _lastupdate and
                    // _diveWasScored. It does not clear awards.
                    _lastupdate = Globals.PacketTypeEnum.NEWDIVER;
                    _diveWasScored = false;

                    AddStatusMessage("OnHeartbeatTimerTick - Sending new diver packet",true);
                    SendPacket(pkt2.GetDataString());
                    _initialCurrentDiverPacketSent = true;
                    _heartbeatcounter = 0;
                    //set the heartbeat to 3 seconds
                    lock (_heartbeatLock) { if (heartbeat != null) { heartbeat.Interval = 3000; } }

                    //get the version
                    Thread.Sleep(100);
                    AddStatusMessage("OnHeartbeatTimerTick - Sending VERSION request",true);

                    cR_GUI_VERSION pktversion = new cR_GUI_VERSION();
                    SendPacket(pktversion.GetDataString());

                    // Only here does the link count as connected. Stopping the timeout timer
                    // afterwards keeps its tick from disconnecting a working link.
                    _isconnected = true;
                    DisposeConnectionTimeoutTimer();
                    OnConnected();
                }
                // Restarted only while connected, and not once Connect or Disconnect has disposed it.
                // When the link is down the timer stays stopped until StartHeartbeatTimer runs again.
                lock (_heartbeatLock) { if (heartbeat != null) { heartbeat.Start(); } }
            }
            else
            {
                // The heartbeat timer was stopped at the top and is not restarted on this path.
                // Heartbeats only resume when StartHeartbeatTimer runs again during a later
                // handshake.
                AddStatusMessage("OnHeartbeatTimerTick - Unable to communicate with Omnisport - not open/connected");
                AddStatusMessage("Unable to communicate with Omnisport - not open/connected", false);
            }
        }

        #endregion

        #region comobject events
        /// <summary>
        /// Keeps the transport's own debug flag, so its debug lines follow the same
        /// detailed-logging filter.
        /// </summary>
        private void Comobject_StatusMessage(object sender, StatusMessageEventArgs e)
        {
            AddStatusMessage(e.StatusMessage, e.IsDebugMessage);
        }

        /// <summary>
        /// Runs on the transport's receive callback, so every packet handler and every event it
        /// raises run on that thread.
        /// </summary>
        private void Comobject_PacketReceived(object sender, PacketEventArgs e)
        {
            ProcessPacket(e.Packet);
        }

        /// <summary>
        /// Starts a fresh handshake. It clears all startup flags, arms the timeout and sends
        /// STARTUP carrying this computer's address, or the short form when none is set. If the
        /// transport reports it is not connected, nothing is sent and only a non-debug status line
        /// is logged.
        /// </summary>
        private void Comobject_Connected(object sender, EventArgs e)
        {
            if (comobject.IsConnected)
            {
                _heartbeatcounter = 0;
                _initialCurrentDiverPacketSent = false;
                _connectingtoTimer = true;
                _gotbatterypacket = false;
                _goteventheatpacket = false;
                _gotdiveconfigpacket = false;

                //start the timeout timer
                StartConnectionTimeoutTimer();

                AddStatusMessage("Sending STARTUP request", true);
                cR_GUI_STARTUP pkt = new cR_GUI_STARTUP(_computeripaddress); //initialize
                SendPacket(pkt.GetDataString());
            }
            else
            {
                _isconnected = false;
                AddStatusMessage("Error: Unable to initialize Omnisport - not connected", false);
            }
        }

        /// <summary>
        /// Forwards the transport's failure without changing any state or timers here.
        /// </summary>
        private void Comobject_ErrorConnecting(object sender, EventArgs e)
        {
            OnErrorConnecting();
        }

        /// <summary>
        /// Sends ACCESS straight to comobject, which, unlike SendPacket, does not require
        /// comobject.IsConnected. _isconnected is cleared and the 10 s deadline armed, so without a
        /// matching ACCESS reply, or when the handshake after it stalls, the attempt is
        /// disconnected. With no computer address set, nothing is sent and no deadline is armed here.
        /// </summary>
        private void Comobject_RequestAccess(object sender, EventArgs e)
        {
            string accessstring = string.Empty;
            if (!string.IsNullOrEmpty(_computeripaddress))
            {
                cR_GUI_ACCESS pkt = new cR_GUI_ACCESS(_computeripaddress);
                accessstring = pkt.GetDataString();

                try
                {

                    // Characters 1 to 4 hold the packet code. Enum.TryParse reads a digit string
                    // as the enum's underlying number, so the code is matched by value.
                    string spkt = accessstring.Length >= 5 ? accessstring.Substring(1, 4) : string.Empty;
                    Globals.SentPacketTypeEnum packetType;
                    if (Enum.TryParse(spkt, out packetType)) { AddStatusMessage(string.Format("sending packet [{0}]", packetType.ToString()), true); }
                    else { AddStatusMessage(string.Format("Unable to determine packet type to send: [{0}]", spkt), true); }

                    if (comobject != null)
                    {
                        // Unlike SendPacket's entries, this packet-log line carries its own time
                        // stamp.
                        string sentpkt = string.Format("[{0}]  S {1} :Length({2})", DateTime.Now.ToString("HH:mm:ss.fff"), SerialPort.ReplaceControlCharacters(accessstring), accessstring.Length);
                        lock (_historyLock)
                        {
                            _sentpackets.Add(sentpkt);
                            if (_sentpackets.Count > _maxPacketHistoryLength)  { _sentpackets.RemoveAt(0); }
                        }
                        _isconnected = false;
                        StartConnectionTimeoutTimer();
                        AddStatusMessage(string.Format("sending ACCESS packet [{0}]", packetType.ToString()));
                        AddStatusMessage(sentpkt);
                        // Sent through the transport directly, so it does not depend on the
                        // transport's IsConnected flag.
                        comobject.SendPacket(accessstring);
                    }
                    else
                    {
                        AddStatusMessage("Error: Unable to send data packet to Omnisport - not connected");
                    }

                }
                catch (Exception ex)
                {
                    AddErrorMessage(string.Format("Unable to send data to Omnisport: {0}", ex.Message));
                    AddErrorMessage(string.Format("Error during send: Inner Exception: {0}", ex.InnerException != null ? ex.InnerException.Message : string.Empty));
                }
            }
            else
            {
                AddErrorMessage("Unable to determine this computers IP address", false);
            }
        }

          #endregion

        #region public methods

        /// <summary>
        /// Each call creates a new transport, wires its events, releases timers and logs from any
        /// earlier attempt, and starts the connection. The rest of the handshake is then driven by
        /// the transport's events.
        /// </summary>
        public void Connect()
        {

            //decide what communication object to use
            if (_conntype == Globals.ConnectionTypeEnum.RS232)
            {
                // RS232 selects the serial transport, and every other connection type selects the
                // network one.
                comobject = new cObdeniaSerial();
            }
            else
            {
                comobject = new cObdeniaNetwork();
            }
            comobject.StatusMessage += Comobject_StatusMessage;
            comobject.PacketReceived += Comobject_PacketReceived;
            comobject.Connected += Comobject_Connected;
            comobject.ErrorConnecting += Comobject_ErrorConnecting;
            comobject.RequestAccess += Comobject_RequestAccess;

            // The COM port is assigned whichever transport was chosen.
            comobject.SerialCOMPort = _sCOMPort;
            // Heartbeat and timeout timers from an earlier attempt are released before the new
            // handshake can start them again.
            DisposeHeartbeatTimer();
            DisposeConnectionTimeoutTimer();

            _sentpackets = new List<string>();
            _rcvdpackets = new List<string>();

            _omniVersion = string.Empty;

            // Further progress happens through RequestAccess, Connected and PacketReceived raised
            // by the transport.
            comobject.Connect();
        }

        /// <summary>
        /// Safe to call when no transport exists. RESET is attempted first and the transport is
        /// released afterwards, and Disconnected is raised in every case.
        /// </summary>
        public void Disconnect()
        {
            _omniVersion = string.Empty;
            try
            {
                // Timers go first so no heartbeat or timeout tick runs while the transport is
                // being torn down.
                DisposeHeartbeatTimer();
                DisposeConnectionTimeoutTimer();

                //create the disconnect string
                AddStatusMessage("Sending RESET",true);
                cR_GUI_RESET disconnect = new cR_GUI_RESET();
                // RESET only reaches the console while the transport reports connected. Otherwise
                // SendPacket only logs that it could not send.
                SendPacket(disconnect.GetDataString());
            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("Disconnect - RESET exception {0}", ex.Message));
            }

            if (comobject != null)
            {
                    // The handlers are detached before the reference is dropped, so this object
                    // stops receiving that transport's events.
                    comobject.Disconnect();
                    comobject.StatusMessage -= Comobject_StatusMessage;
                    comobject.PacketReceived -= Comobject_PacketReceived;
                    comobject.Connected -= Comobject_Connected;
                    comobject.ErrorConnecting -= Comobject_ErrorConnecting;
                    comobject.RequestAccess -= Comobject_RequestAccess;
                    comobject = null;
            }

            _isconnected = false;
            OnDisconnect();


        }

        #region get/set methods

        /// <summary>
        /// Changes only the stored current diver, which must already exist. The console sees the
        /// value with the next scoreboard packet.
        /// </summary>
        public void SetTotalAward(float newTotal)
        {
            _curdiver.TotalScore = newTotal;
        }

        /// <summary>
        /// Same precondition as SetTotalAward. UpdateTimingSystem's NEWDIVER case calls this with
        /// 0.
        /// </summary>
        public void SetDiveTotal(float diveTotal)
        {
            _curdiver.DiveTotal = diveTotal;
        }

        /// <summary>
        /// Needs _event to be set. A judge number above the event's judge count is not stored but
        /// can still be sent. Once the dive is marked scored, awards are kept locally only.
        /// </summary>
        public void SetJudgeAward(int JudgeNumber, float JudgeAward, bool UpdateTimingSystem)
        {
            AddStatusMessage(string.Format("Setting judge award for judge {0} to {1}", JudgeNumber, JudgeAward), true);
            // Index is the judge number minus one, so judge 1 fills slot 0.
            if (JudgeNumber <= _event.NumJudges) { _awards[JudgeNumber - 1] = JudgeAward; }

            // Set by the scored, balk, failed and abort updates, so late award edits don't reach
            // the console until a new diver clears it.
            if (_diveWasScored) { return; }

            if (UpdateTimingSystem)
            {
                AddStatusMessage(string.Format("updating omni with judge award packet for judge {0}", JudgeNumber), true);
                cR_GUI_SET_JSCORE pkt = new cR_GUI_SET_JSCORE(JudgeNumber, JudgeAward);
                SendPacket(pkt.GetDataString());
            }
        }

        /// <summary>
        /// Replaces the slot at iBoardPosition and blanks every later slot, leaving earlier slots
        /// untouched. Example: position 3 sets slot index 2, blanks indices 3 to 9 and leaves
        /// indices 0 and 1. Position 0 or below blanks all ten, and above 10 changes nothing.
        /// Calling with position 1 first therefore fills every slot.
        /// </summary>
        public void AddLeaderboardDiver(int iBoardPosition, int iBoardRank, int iDiverOrder, string sDiverName, string sTeam, float fTotalScore, bool bCompleted)
        {

            cLeaderboard lead = new cLeaderboard();
            lead.Rank = iBoardRank;
            lead.DiverOrder = iDiverOrder;
            lead.DiverName = sDiverName;
            lead.TeamName = sTeam;
            lead.TotalScore = fTotalScore;
            lead.DiveCompleted = bCompleted;
            lead.HasData = true;

            for (int i = 1; i <= 10; i++)
            {
                if (i == iBoardPosition) { _leader[i-1] = lead; }
                
                if (i > iBoardPosition) { _leader[i-1] = new cLeaderboard(); } 
            }
        }

        /// <summary>
        /// Builds a new diver object each time rather than updating the stored one.
        /// </summary>
        public void CurrentNextDiver(string sCurrentOrNext, int iDiverOrder, string sDiverName, string sTeam, float fTotalScore, string sDiveNmbr, string sDiveDesc, float fDiveDD, int iLeaderboardRank, float fDiveTotal)
        {

            cCurrentNextDiver diver = new cCurrentNextDiver();

            diver.DiverName = sDiverName;
            diver.DiverOrder = iDiverOrder;
            diver.LeaderboardRank = iLeaderboardRank;
            diver.TeamName = sTeam;
            diver.TotalScore = fTotalScore;
            diver.DiveNumAndPos = sDiveNmbr;
            diver.DiveDD = fDiveDD;
            diver.DiveDesc = sDiveDesc;
            diver.DiveTotal = fDiveTotal;

            // Only the exact string CURRENT updates the current diver; any other value, including
            // lowercase, replaces the next diver.
            if (sCurrentOrNext == "CURRENT")
            {
                _curdiver = diver;
            }
            else
            {
                _nextdiver = diver;
            }

        }

        /// <summary>
        /// Needs an existing current diver. It sends nothing; the change reaches the console with
        /// the next UpdateTimingSystem.
        /// </summary>
        public void SetCurrentDive(string sDiveNmbr, string sDiveDesc, float fDiveDD, bool UpdateTimingSystem)
        {
            _curdiver.DiveNumAndPos = sDiveNmbr;
            _curdiver.DiveDesc = sDiveDesc;
            _curdiver.DiveDD = fDiveDD;
        }

        /// <summary>
        /// Replaces the event object and clears awards for judges beyond the new count.
        /// </summary>
        public void SetEventInformation(string sEventName, string sBoardLevel, int iCurrentRound, int iEventNum,string sEventNum, string sEventStage, int iNumJudges)
        {

            _event = new cEventInfo();
            _event.EventName = sEventName;
            _event.BoardLevel = sBoardLevel;
            _event.CurrentRound = iCurrentRound;
            _event.iEventNmbr = iEventNum;
            _event.sEventNmbr = sEventNum;
            _event.EventStage = sEventStage;
            _event.NumJudges = iNumJudges;

            // Example: 7 judges nulls indices 7 to 10, which are judges 8 to 11, and keeps judges
            // 1 to 7. A count of 11 or more clears nothing, and a negative count throws.
            for (int i = iNumJudges; i < 11; i++)
            {
                _awards[i] = null;
            }
        }

        /// <summary>
        /// Same fill rule as AddLeaderboardDiver over three slots: the given position is set, later
        /// ones are blanked and earlier ones are kept. Position 1 fills all three, position 0 or
        /// below blanks all three, and above 3 changes nothing.
        /// </summary>
        public void SetOvertakePosition(int PositionInList, int PositiontoOvertake, float TotalNeeded)
        {

            for (int i = 1; i <= 3; i++)
            {
                if (i == PositionInList)
                {
                    //i-1 is used because the loop is from 1 to 3 but the collection is zero-based
                    _overtake[PositionInList-1] = new cLeaderboard() { Rank = PositiontoOvertake, TotalScore = TotalNeeded, HasData = true };
                }
                else if (i > PositionInList)
                {
                    //also have to clean out any previous data
                    _overtake[i - 1] = new cLeaderboard();
                }
            }
        }

        #endregion

        #region packet and data sending methods

        /// <summary>
        /// Updates local scoring state for the kind of update, then sends one full scoreboard
        /// packet of that type. NONE and UPDATED send without changing state, and unlisted types
        /// are logged and still sent.
        /// </summary>
        public void UpdateTimingSystem(Globals.PacketTypeEnum TypeOfUpdate)
        {
            switch (TypeOfUpdate)
            {
                case Globals.PacketTypeEnum.NEWDIVER:
                    // A new diver starts with every award slot empty and a zero dive total, and
                    // SetJudgeAward may send awards again.
                    Array.Clear(_awards, 0, _awards.Length);
                    SetDiveTotal(0);
                    _diveWasScored = false;
                    AddStatusMessage("ObdeniaCom.UpdateTimingSystem - new dive",true);
                    break;
                case Globals.PacketTypeEnum.DIVESCORED:
                case Globals.PacketTypeEnum.BALK:
                case Globals.PacketTypeEnum.FAILEDDIVE:
                case Globals.PacketTypeEnum.ABORT:
                    // These outcomes stop further award edits from being sent until the next
                    // NEWDIVER.
                    _diveWasScored = true;
                    AddStatusMessage("ObdeniaCom.UpdateTimingSystem - dive scored",true);
                    break;
                case Globals.PacketTypeEnum.NONE:
                    break;
                case Globals.PacketTypeEnum.UPDATED:
                    break;
                default:
                    AddStatusMessage(string.Format("ObdeniaCom.UpdateTimingSystem - type not found {0}", TypeOfUpdate.ToString()), true);
                    break;
            }

            // The enum's numeric value becomes the two-character type field; for example, a value
            // of 5 goes out as 05.
            cR_GUI_DIVE_SCOREBOARD pkt = new cR_GUI_DIVE_SCOREBOARD((int)TypeOfUpdate);
            pkt.EventInfo = _event;
            pkt.CurrentDiver = _curdiver;
            pkt.NextDiver = _nextdiver;
            pkt.Leaderboard = _leader;
            pkt.OvertakeInfo = _overtake;
            pkt.JudgeAwards = _awards;
            pkt.SynchroPartner = _partner;

            _lastupdate = TypeOfUpdate;

            AddStatusMessage("ObdeniaCom.UpdateTimingSystem - sending packet");
            // GetDataString runs before SendPacket's try block, so missing diver, event or
            // leaderboard state throws to the caller instead of being logged.
            SendPacket(pkt.GetDataString());
            AddStatusMessage("ObdeniaCom.UpdateTimingSystem - packet sent");
        }


        /// <summary>
        /// Only sends the request. The reply arrives through ProcessPacket and surfaces as the
        /// VersionNumber event.
        /// </summary>
        public void GetVersion()
        {

            AddStatusMessage("Sending VERSION request");
            cR_GUI_VERSION pkt = new cR_GUI_VERSION();

            SendPacket(pkt.GetDataString());

        }

        /// <summary>
        /// Every packet class frames the same way. A start byte 1 is followed by a four-digit code,
        /// a two-character sub field, a three-digit data length, byte 2 and the data; a checksum of
        /// that part and a closing byte 4 come last.
        /// </summary>
        private class cR_GUI_ACCESS
        {
          
            private string _ipaddress = string.Empty;

            public cR_GUI_ACCESS(string IPaddress)
            {
             
                _ipaddress = IPaddress;
            }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                _ipaddress = string.IsNullOrEmpty(_ipaddress) ? "0.0.0.0" : _ipaddress;
                if (_ipaddress.Split('.').Count() != 4) { _ipaddress = "0.0.0.0"; }

                hs.Append('\u0001');
                dp.Append("0901");
                dp.Append("00");
                dp.Append("012");
                dp.Append('\u0002');
                string[] TAddr = _ipaddress.Split('.');
                // Each octet is prefixed with zeros and cut to its last three characters; an octet
                // of 5 becomes 0005 and then 005, which gives the declared 12 data characters.
                dp.Append(string.Format("000{0}", TAddr[0]).Right(3));
                dp.Append(string.Format("000{0}", TAddr[1]).Right(3));
                dp.Append(string.Format("000{0}", TAddr[2]).Right(3));
                dp.Append(string.Format("000{0}", TAddr[3]).Right(3));
                hs.Append(dp.ToString());
                // The checksum covers only the body from the code through the data, not the start
                // byte.
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// The parameterless constructor and a null or empty address both produce the short form
        /// with length 000.
        /// </summary>
        private class cR_GUI_STARTUP
        {
            private string _ipaddress = string.Empty;

            public cR_GUI_STARTUP() { }

            public cR_GUI_STARTUP(string IPaddress)
            {
                _ipaddress = IPaddress;
            }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');
                if (string.IsNullOrEmpty(_ipaddress))
                {
                    dp.Append("0002");
                    dp.Append("00");
                    dp.Append("000");
                    dp.Append('\u0002');
                }
                else
                {
                    dp.Append("0002");
                    dp.Append("00");
                    dp.Append("012");
                    dp.Append('\u0002');
                    // Unlike ACCESS, the address is not checked here, so one with fewer than four
                    // dot-separated parts throws.
                    string[] TAddr = _ipaddress.Split('.');
                    dp.Append(string.Format("000{0}", TAddr[0]).Right(3));
                    dp.Append(string.Format("000{0}", TAddr[1]).Right(3));
                    dp.Append(string.Format("000{0}", TAddr[2]).Right(3));
                    dp.Append(string.Format("000{0}", TAddr[3]).Right(3));
                }
                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// Request with no data; the console's answer is decoded by Process_VERSION.
        /// </summary>
        private class cR_GUI_VERSION
        {

            public cR_GUI_VERSION() { }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');

                dp.Append("0900");
                dp.Append("00");
                dp.Append("000");
                dp.Append('\u0002');

                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// Sent by the heartbeat tick with sub field 01 and no data. The handshake counts an ACK or
        /// NAK plus a judge status reply as its answer.
        /// </summary>
        private class cR_GUI_HEARTBEAT
        {

            public cR_GUI_HEARTBEAT()
            {
            }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');
                dp.Append("0003");
                dp.Append("01");
                dp.Append("000");
                dp.Append('\u0002');
                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// The judge count goes in the sub field padded to two digits, so 7 becomes 07. A count of
        /// 100 or more would widen the field.
        /// </summary>
        private class cR_GUI_SET_JUDGES
        {
            private int _numjudges = 7;
          
            public cR_GUI_SET_JUDGES(int NumJudges)
            {
           
                _numjudges = NumJudges;
            }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');
                dp.Append("0060");
                dp.Append(_numjudges.ToString().PadLeft(2, '0'));
                dp.Append("000");
                dp.Append('\u0002');
                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// The judge number goes in the sub field padded to two digits, and the award is four data
        /// characters, matching the declared length 004.
        /// </summary>
        private class cR_GUI_SET_JSCORE
        {
            private float _award = 0;
            private int _judgenumber = 1;

            public cR_GUI_SET_JSCORE(int JudgeNumber, float JudgeAward)
            {
                _award = JudgeAward;
                _judgenumber = JudgeNumber;
            }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');
                dp.Append("0062");
                dp.Append(_judgenumber.ToString().PadLeft(2, '0'));
                dp.Append("004");
                dp.Append('\u0002');
                dp.Append(_award.FloatToString(4, 1));
                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// Sent by Disconnect before the transport is released; it carries no data.
        /// </summary>
        private class cR_GUI_RESET
        {

            public cR_GUI_RESET() { }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');
                dp.Append("0005");
                dp.Append("00");
                dp.Append("000");
                dp.Append('\u0002');
                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// The data is 18 characters: a 10-character date and an 8-character 24-hour time.
        /// Invariant culture keeps the slash and colon separators whatever the machine's locale.
        /// </summary>
        private class cR_GUI_SET_TOD
        {

            public cR_GUI_SET_TOD() { }

            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');
                dp.Append("0055");
                dp.Append("00");
                dp.Append("018");
                dp.Append('\u0002');
                dp.Append(DateTime.Now.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture));
                dp.Append(DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture));
                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');

                return hs.ToString();
            }
        }

        /// <summary>
        /// The setters store the caller's objects and arrays by reference. The packet reflects
        /// their contents at the moment GetDataString runs.
        /// </summary>
        private class cR_GUI_DIVE_SCOREBOARD
        {
            private int _packettype;

            private cCurrentNextDiver _cur;
            private cCurrentNextDiver _next;
            private cLeaderboard[] _lead;
            private cEventInfo _event;
            private cCurrentNextDiver _partner;
            private float?[] _awards;
            private cLeaderboard[] _overtake;


            public cR_GUI_DIVE_SCOREBOARD(int PacketType)
            {
                _packettype = PacketType;
            }

            public cCurrentNextDiver CurrentDiver { set { _cur = value; } }
            public cCurrentNextDiver NextDiver { set { _next = value; } }
            public cCurrentNextDiver SynchroPartner { set { _partner = value; } }
            public cLeaderboard[] Leaderboard { set { _lead = value; } }
            public cEventInfo EventInfo { set { _event = value; } }
            public float?[] JudgeAwards { set { _awards = value; } }
            public cLeaderboard[] OvertakeInfo { set { _overtake = value; } }

            /// <summary>
            /// When every FloatToString and DDString result has the width the blank branches use (4
            /// and 6, and 3 for DD), the data adds to 858. That is 123 for the current diver with
            /// judges 1 to 9, 430 for the leaderboard, 42 for the event and 58 each for the current
            /// dive and the partner. Then come 24 for overtakes, 10 markers, 20 ranks, 2 for the
            /// current rank, 83 for the next diver and 8 for judges 10 and 11.
            /// </summary>
            public string GetDataString()
            {
                StringBuilder hs = new StringBuilder("");
                StringBuilder dp = new StringBuilder("");

                hs.Append('\u0001');
                dp.Append("0061");
                dp.Append(string.Format("{0:00}", _packettype));
                // Declared data length, which holds only while every field keeps its fixed width.
                dp.Append("858");
                dp.Append('\u0002');


                //current diver block
                dp.Append(_cur.DiverOrder.ToString().PadLeft(2));
                // Text fields are trimmed, cut to the field width and padded on the left, so names
                // come out right-aligned.
                dp.Append(_cur.DiverName.Trim().Left(20).PadLeft(20));
                dp.Append(_cur.TeamName.Trim().Left(15).PadLeft(15));
                dp.Append(_cur.TotalScore.FloatToString(6, 2));
                dp.Append(_cur.DiveNmbr.Trim().Right(4).PadLeft(4));
                dp.Append(_cur.DiveDesc.Trim().Left(30).PadLeft(30));
                dp.Append(_cur.DivePos.Trim().Right(1).PadLeft(1));
                dp.Append(_cur.DiveDD.DDString());

                // Judges 1 to 9, four characters each. A judge beyond the event's count, or one
                // with no award, is sent as blanks.
                for (int i = 0; i < 9; i++)
                {
                    //awards for each judge
                    if (i < _event.NumJudges) 
                    {
                        if (_awards[i]!=null) { dp.Append(((float)_awards[i]).FloatToString(4, 1)); }
                        else { dp.Append(string.Empty.PadLeft(4)); }
                    }
                    else { dp.Append(string.Empty.PadLeft(4)); }
                }
                dp.Append(_cur.DiveTotal.FloatToString(6, 2));

                //leaderboard block
                for (int i = 0; i < 10; i++)
                {
                    // Ten slots of 43 characters each. A slot without data becomes blanks, but the
                    // slot itself must not be null.
                    if (_lead[i].HasData)
                    {
                        dp.Append(_lead[i].DiverOrder.ToString().PadLeft(2));
                        dp.Append(_lead[i].DiverName.Trim().Left(20).PadLeft(20));
                        dp.Append(_lead[i].TeamName.Trim().Left(15).PadLeft(15));
                        dp.Append(_lead[i].TotalScore.FloatToString(6, 2));
                    }
                    else
                    {
                        dp.Append(string.Empty.PadLeft(2));
                        dp.Append(string.Empty.PadLeft(20));
                        dp.Append(string.Empty.PadLeft(15));
                        dp.Append(string.Empty.PadLeft(6));
                    }
                }

                //event information block
                dp.Append(_event.EventName.Trim().Left(26).PadLeft(26));
                // The event number and stage below must be one character each. PadLeft pads but
                // does not cut, so a longer value lengthens the data beyond the declared 858.
                dp.Append(_event.BoardLevel.Trim().Left(9).PadLeft(9));
                dp.Append(_event.CurrentRound.ToString().PadLeft(2));
                dp.Append(_event.iEventNmbr.ToString().PadLeft(3));

                dp.Append(_event.sEventNmbr.Trim().PadLeft(1));
                dp.Append(_event.EventStage.Trim().PadLeft(1));

                //current dive block
                dp.Append(_cur.DiverName.Trim().Left(20).PadLeft(20));
                // The current diver's name and dive are sent a second time here, apart from the
                // first block.
                dp.Append(_cur.DiveNmbr.Trim().Right(4).PadLeft(4));
                dp.Append(_cur.DiveDesc.Trim().Left(30).PadLeft(30));
                dp.Append(_cur.DivePos.Trim().Right(1).PadLeft(1));
                dp.Append(_cur.DiveDD.DDString());

                //synchro partner block
                if (_partner != null)
                {
                    // With no partner set, the same 58 characters are sent as spaces.
                    dp.Append(_partner.DiverName.Trim().Left(20).PadLeft(20));
                    dp.Append(_partner.DiveNmbr.Trim().Right(4).PadLeft(4));
                    dp.Append(_partner.DiveDesc.Trim().Left(30).PadLeft(30));
                    dp.Append(_partner.DivePos.Trim().Right(1).PadLeft(1));
                    dp.Append(_partner.DiveDD.DDString());
                }
                else
                {
                    dp.Append(string.Empty.PadLeft(20));
                    dp.Append(string.Empty.PadLeft(4));
                    dp.Append(string.Empty.PadLeft(30));
                    dp.Append(string.Empty.PadLeft(1));
                    dp.Append(string.Empty.PadLeft(3));
                }

                //overtake block
                for (int i = 0; i < 3; i++)
                {
                    // Three overtake entries of a two-character rank and a six-character total.
                    if (_overtake[i].HasData)
                    {
                        dp.Append(_overtake[i].Rank.ToString().PadLeft(2));
                        dp.Append(_overtake[i].TotalScore.FloatToString(6, 2));
                    }
                    else
                    {
                        dp.Append(string.Empty.PadLeft(2));
                        dp.Append(string.Empty.PadLeft(6));
                    }
                }

                //where to put the circle symbols to indicate completed diver
                for (int i = 0; i < 10; i++)
                {
                    // One marker per leaderboard slot: a completed diver gets a space, while an
                    // unfinished diver and an empty slot get an asterisk.
                    if (_lead[i].HasData )
                    {
                        dp.Append(((_lead[i].DiveCompleted) ? " " : "*")); //* = starting symbol
                    }
                    else
                    {
                        dp.Append("*");
                    }
                }

                // Ranks for the ten leaderboard slots, blank where a slot has no data.
                for (int i = 0; i < 10; i++)
                {
                    if (_lead[i].HasData )
                    {
                        dp.Append(_lead[i].Rank.ToString().PadLeft(2));
                    }
                    else
                    {
                        dp.Append(string.Empty.PadLeft(2));
                    }
                }
                if (_cur != null)
                {
                    dp.Append(_cur.LeaderboardRank.ToString().PadLeft(2));
                }
                else
                {
                    dp.Append(string.Empty.PadLeft(2));
                }

                // The next diver must be set, since every field here is read without a null check.
                dp.Append(_next.LeaderboardRank.ToString().PadLeft(2));
                dp.Append(_next.DiverOrder.ToString().PadLeft(2));
                dp.Append(_next.DiverName.Trim().Left(20).PadLeft(20));
                dp.Append(_next.TeamName.Trim().Left(15).PadLeft(15));
                dp.Append(_next.TotalScore.FloatToString(6, 2));
                dp.Append(_next.DiveNmbr.Trim().Right(4).PadLeft(4));
                dp.Append(_next.DiveDesc.Trim().Left(30).PadLeft(30));
                dp.Append(_next.DivePos.Trim().Right(1).PadLeft(1));
                dp.Append(_next.DiveDD.DDString());

                // Judges 10 and 11 sit at the end of the data, after the next diver block.
                for (int i = 9; i < 11; i++)
                {
                    //awards for judge 10 and 11
                    if (i < _event.NumJudges)
                    {
                        if (_awards[i]!=null)
                        {
                            dp.Append(((float)_awards[i]).FloatToString(4, 1));
                        }
                        else { dp.Append(string.Empty.PadLeft(4)); }
                    }
                    else { dp.Append(string.Empty.PadLeft(4)); }
                }

                hs.Append(dp.ToString());
                hs.Append(dp.ToString().CalculateCRC());
                hs.Append('\u0004');
                return hs.ToString();
            }
        }

        /// <summary>
        /// Every outgoing packet except ACCESS passes through here, and nothing is sent unless the
        /// transport reports connected. Errors from the transport are caught and logged as debug
        /// errors, so callers never see them.
        /// </summary>
        private void SendPacket(string packetstring)
        {
            try
            {
                // Characters 1 to 4 are the code, read by numeric value into the sent-packet enum
                // only for logging and for the ACCESS check below.
                string spkt = packetstring.Length >= 5 ? packetstring.Substring(1, 4) : string.Empty;
                Globals.SentPacketTypeEnum packetType;
                if (Enum.TryParse(spkt, out packetType)) { AddStatusMessage(string.Format("ObdeniaCom.SendPacket - sending packet [{0}]", packetType.ToString())); }
                else { AddStatusMessage(string.Format("ObdeniaCom.Unable to determine packet type to send: [{0}]", spkt)); }

                if (comobject != null && comobject.IsConnected)
                {
                    if (packetType == Globals.SentPacketTypeEnum.R_GUI_ACCESS) {comobject.IsConnected = false;} //set this so next packet will get buffered
                    // These log lines report the flag after the ACCESS change above; either way
                    // the packet is still sent.
                    if (comobject.IsConnected) { AddStatusMessage("ObdeniaCom.SendPacket - comobject.IsConnected = true"); }
                    if (!comobject.IsConnected) { AddStatusMessage("ObdeniaCom.SendPacket - comobject.IsConnected = false"); }

                    // Unlike the ACCESS entry made in Comobject_RequestAccess, this line has no
                    // time stamp.
                    string sentpkt = string.Format("S {0} :Length({1})", SerialPort.ReplaceControlCharacters(packetstring), packetstring.Length);
                    lock (_historyLock)
                    {
                        _sentpackets.Add(sentpkt);
                        if (_sentpackets.Count > _maxPacketHistoryLength) { _sentpackets.RemoveAt(0); }
                    }
                    AddStatusMessage(sentpkt);
                    comobject.SendPacket(packetstring);
                    AddStatusMessage(string.Format("ObdeniaCom.SendPacket - packet [{0}] sent", packetType.ToString()));
                   
                }
                else
                {
                    AddStatusMessage("Error: Unable to send data packet to Omnisport - not connected");
                }
            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("Unable to send data to Omnisport: {0}", ex.Message));
            }

        }

        #endregion

        #endregion

        #region private methods

        /// <summary>
        /// Replaces the diver and event objects with empty ones and clears the arrays. The
        /// leaderboard and overtake arrays are recreated with null elements and must be refilled
        /// before a scoreboard packet.
        /// </summary>
        private void ResetAllData()
        {
            _omniVersion = string.Empty;
            _sOmniTimerID = string.Empty;

            _curdiver = new cCurrentNextDiver();
            _nextdiver = new cCurrentNextDiver();
            _partner = new cCurrentNextDiver();
            _leader = new cLeaderboard[10];
            _overtake = new cLeaderboard[3];

            _event = new cEventInfo();

            _ibatterysource = 99;
            _ibatterylevel = 99;

            Array.Clear(_judgestatus, 0, _judgestatus.Length);
            Array.Clear(_awards, 0, _awards.Length);
            _isconnected = false;

        }

        /// <summary>
        /// Example with a 30-byte packet: the received checksum is bytes 27 and 28, the computed
        /// one covers bytes 1 to 26, and byte 29 is the end marker. Packets shorter than four bytes
        /// give an empty string and are rejected.
        /// </summary>
        private bool PacketChecksumValid(List<byte> packet)
        {
            bool bresult = false;

            int ilen = packet.Count();
            string sChksumReceived = ilen >= 3 ? SerialPort.AsciiByteArrayToString(packet.GetRange(ilen - 3, 2).ToArray()) : string.Empty;
            string sChksumCalculated = ilen >= 4 ? (packet.GetRange(1, ilen - 1 - 3).ToArray()).CalculateCRC() : string.Empty;

            if (!string.IsNullOrEmpty(sChksumReceived) && !string.IsNullOrEmpty(sChksumCalculated) && (sChksumCalculated == sChksumReceived))
            {
                //checksum is valid
                bresult = true;
            }
            else
            {
                //something isn't right
                AddStatusMessage(string.Format("Invalid - Checksum received [{0}] <> checksum calculated [{1}]", sChksumReceived, sChksumCalculated));
            }

            return bresult;
            
        }

        /// <summary>
        /// Only frames that start with byte 1 and end with byte 4 are handled; anything else is
        /// dropped without a log line. Handler exceptions are caught here and logged as debug
        /// errors, so the receive callback never sees them.
        /// </summary>
        private void ProcessPacket(List<byte> packet)
        {
            try
            {
                int ilen = packet.Count();

                if (ilen >= 1)
                {
                    if (packet[0].Equals((byte)1))
                    {
                        if (packet[ilen-1].Equals((byte)4))
                        {
                            //the start and end markers are in the packet -- it is a packet

                            string sactpkt = SerialPort.ReplaceControlCharacters(SerialPort.AsciiByteArrayToString(packet.ToArray())); //before checksum is checked to see if it's not bad

                            // The packet is logged before the checksum test so a corrupt frame
                            // still appears in the history.
                            string recvpkt = string.Format("R {0} :Length({1})", sactpkt, ilen);
                            lock (_historyLock)
                            {
                                _rcvdpackets.Add(recvpkt);
                                if (_rcvdpackets.Count > _maxPacketHistoryLength) { _rcvdpackets.RemoveAt(0); }
                            }
                            AddStatusMessage(recvpkt);

                            if (PacketChecksumValid(packet) == false)
                            {
                                AddStatusMessage("packet - invalid checksum");
                            }
                            else
                            {
                                // Bytes 1 to 4 are the type code, parsed by numeric value into the
                                // received-packet enum.
                                string spkt = ilen >= 5 ? SerialPort.AsciiByteArrayToString(packet.GetRange(1, 4).ToArray()) : string.Empty;
                                Globals.ReceivedPacketTypeEnum packetType;
                                // A failed parse leaves packetType at the enum's zero value, and
                                // the switch below still runs on it.
                                if (Enum.TryParse(spkt, out packetType))
                                {
                                    AddStatusMessage(string.Format("packet [{0}] received", packetType.ToString()));
                                }
                                else
                                {
                                    AddStatusMessage(string.Format("Unable to determine packet type: [{0}]", spkt));
                                }

                                switch (packetType)
                                {
                                    case Globals.ReceivedPacketTypeEnum.GUI_NAK:
                                        Process_NAK(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_ACK:
                                        Process_ACK(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_JUDGE_STATUS:
                                        Process_JUDGE_STATUS(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_VERSION:
                                        Process_VERSION(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_TOD:
                                        Process_TOD(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_ACCESS:
                                        Process_ACCESS(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_BATTERY:
                                        Process_BATTERY(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_DIVE_JUDGE:
                                        Process_GUI_DIVE_JUDGE(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_EVENT_HEAT:
                                        Process_EVENT_HEAT(packet);
                                        break;
                                    case Globals.ReceivedPacketTypeEnum.GUI_DIVE_CONFIG:
                                        Process_DIVE_CONFIG(packet);
                                        break;
                                    default:
                                        AddStatusMessage(string.Format("packet type from Omnisport not processed ({0})", spkt));
                                        break;

                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("Unable to process received packet: {0}", ex.Message));
            }
        }

        private void Process_JUDGE_STATUS(List<byte> packet)
        {

            //JUDGE_STATUS
            int inumjudges = 2;
            // The count comes from the three-digit length field at bytes 7 to 9. int.TryParse
            // writes 0 on failure, so the initial 2 never survives and an unparsable length
            // reports no judges.
            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(7, 3).ToArray()), out inumjudges);

            int JudgeValue = 0;

            for (int i = 0; i < inumjudges; i++)
            {
                // One digit per judge starting at byte 11; a non-digit parses to 0 and counts as
                // inactive.
                int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(11 + i, 1).ToArray()), out JudgeValue);
                _judgestatus[i] = JudgeValue != 0; //0 = Inactive, 1 = Active
                
                OnJudgeStatus(new JudgeStatusEventArgs(i + 1, JudgeValue));
            }

            // Half of the heartbeat answer; the tick also waits for an ACK or NAK.
            if (_heartbeatsent==true) {_gotjudgestatus=true;}

            
        }

        private void Process_GUI_DIVE_JUDGE(List<byte> packet)
        {
            //process the judge award
            //GUI_DIVE_JUDGE

            int judgenum = 0;
            // The whole decode is wrapped so a malformed award packet is logged here and the
            // closing status line still runs.
            float award = 0;
            try
            {
                // The judge number comes from the sub field at bytes 5 and 6, and the award from
                // data bytes 11 to 14.
                int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(5, 2).ToArray()), out judgenum);
                float.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(11, 4).ToArray()), out award);

                // Needs _event. A judge number of 0, which is also what an unparsable field gives,
                // makes the index -1; that throws into the catch and no award event is raised.
                if (judgenum <= _event.NumJudges) { _awards[judgenum - 1] = award; }
                AddStatusMessage(string.Format("ObdeniaCom.Process_GUI_DIVE_JUDGE - Received award of {0} from judge pad {1}", award, judgenum));
                AddStatusMessage(string.Format("Judge pad {0} Award {1} for {2} {3}", judgenum, award, _curdiver.DiveNumAndPos, _curdiver.DiverName), false);

                OnReceiveAward(new AwardEventArgs(judgenum, award));
            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("Process_GUI_DIVE_JUDGE - error: {0}",ex.Message));
            }
            AddStatusMessage("ObdeniaCom.Process_GUI_DIVE_JUDGE - event complete");
        }

        private void Process_BATTERY(List<byte> packet)
        {
            //process the battery packet
            //GUI_BATTERY		

            try
            {
                // Source and level are single digits at bytes 11 and 12. An unparsable digit
                // becomes 0, which the properties show as Battery and Low.
                int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(11, 1).ToArray()), out _ibatterysource);
                int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(12, 1).ToArray()), out _ibatterylevel);
            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("Process_BATTERY - error: {0}",ex.Message));
                
                // Resets to the unknown value only when decoding throws, for example on a packet
                // too short for these bytes.
                _ibatterysource = 99;
                _ibatterylevel = 99;
            }

            // Set even after a decode error, so a malformed battery reply still counts toward the
            // handshake.
            _gotbatterypacket = true;

            AddStatusMessage("BATTERY processed");

            if (_connectingtoTimer) { ConnectingResponseCheck(); }


        }

        private void Process_EVENT_HEAT(List<byte> packet)
        {
            //GUI_EVENT_HEAT
            //process the event and heat packet

            try
            {
                // Event number at bytes 12 to 14, event letter at 15, round at 16 and heat at 17
                // and 18. A short packet throws into the catch and leaves the later fields as they
                // were.
                int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(12, 3).ToArray()), out _ieventnumber);
                _seventnumber = packet.Count() >= 15 ? SerialPort.AsciiByteArrayToString(packet.GetRange(15, 1).ToArray()) : string.Empty;
                _round = packet.Count() >= 16 ? SerialPort.AsciiByteArrayToString(packet.GetRange(16, 1).ToArray()) : string.Empty;
                int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(17, 2).ToArray()), out _heatnumber);
            }
            catch (Exception ex)
            {
                AddErrorMessage(string.Format("Process_EVENT_HEAT - error: {0}",ex.Message));
            }

            // Set whether or not decoding succeeded, like the battery flag.
            _goteventheatpacket = true;

            AddStatusMessage("EVENT_HEAT processed");

            if (_connectingtoTimer) { ConnectingResponseCheck(); }

        }

        private void Process_DIVE_CONFIG(List<byte> packet)
        {
            // Set before any decoding. If a short packet makes a GetRange call throw, the
            // exception reaches ProcessPacket and this packet raises no config event and makes no
            // handshake check.
            _gotdiveconfigpacket = true;
           
            List<ConfigOptions> cfg = new List<ConfigOptions>();

            int itemp;

            // Only the network transport adds a row naming the timer ID from the ACCESS reply.
            if (comobject is cObdeniaNetwork)
            {
                cfg.Add(new ConfigOptions() { colTitle = "Connected To", colValue = 0, colDescription = string.Format("OMNI{0}", _sOmniTimerID) });
            }
            
            // The line count is two digits at bytes 11 and 12. Each later setting is one digit, in
            // order from byte 13 to byte 22.
            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(11, 2).ToArray()), out itemp);
            cfg.Add(new ConfigOptions() { colTitle = "# of Lines", colValue = itemp, colDescription = itemp.ToString() });

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(13, 1).ToArray()), out itemp);
            cfg.Add(new ConfigOptions() { colTitle = "Display Lead Diver", colValue = itemp, colDescription = (itemp == 1) ? "Yes" : "No" });

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(14, 1).ToArray()), out itemp);
            cfg.Add(new ConfigOptions() { colTitle = "Multisport Scoreboard", colValue = itemp, colDescription = (itemp == 1) ? "Yes" : "No" });

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(15, 1).ToArray()), out itemp);
            ConfigOptions co = new ConfigOptions();
            co.colTitle = "Scoreboard Port";
            co.colValue = itemp;
            switch (itemp)
            {
                case 0:
                    co.colDescription = "Multidrop";
                    break;
                case 1:
                    co.colDescription = "Multiline";
                    break;
                case 2:
                    co.colDescription = "Omega";
                    break;
                case 3:
                    co.colDescription = "Multicast";
                    break;
                default:
                    co.colDescription = string.Format("Unknown {0}", itemp);
                    break;
            }
            cfg.Add(co);

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(16, 1).ToArray()), out itemp);
            co = new ConfigOptions();
            co.colTitle = "RTD Port";
            co.colValue = itemp;
            switch (itemp)
            {
                case 0:
                    co.colDescription = "RTD";
                    break;
                case 1:
                    co.colDescription = "CTS";
                    break;
                default:
                    co.colDescription = string.Format("Unknown {0}", itemp);
                    break;
            }
            cfg.Add(co);

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(17, 1).ToArray()), out itemp);
            co = new ConfigOptions();
            co.colTitle = "Meet Manager Port";
            co.colValue = itemp;
            switch (itemp)
            {
                case 0:
                    co.colDescription = "Omni6000";
                    break;
                case 1:
                    co.colDescription = "Omni2000";
                    break;
                case 2:
                    co.colDescription = "CTS";
                    break;
                default:
                    co.colDescription = string.Format("Unknown {0}", itemp);
                    break;
            }
            cfg.Add(co);

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(18, 1).ToArray()), out itemp);
            co = new ConfigOptions();
            co.colTitle = "Time of Day Mode";
            co.colValue = itemp;
            switch (itemp)
            {
                case 0:
                    co.colDescription = "12 Hour";
                    break;
                case 1:
                    co.colDescription = "24 Hour";
                    break;
                default:
                    co.colDescription = string.Format("Unknown {0}", itemp);
                    break;
            }
            cfg.Add(co);

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(19, 1).ToArray()), out itemp);
            co = new ConfigOptions();
            co.colTitle = "Intensity Level";
            co.colValue = itemp;
            // Each step lowers intensity by 10 percent: 0 shows 100 % and 3 shows 70 %.
            co.colDescription = string.Format("{0} %", 100 - (itemp * 10));
            cfg.Add(co);

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(20, 1).ToArray()), out itemp);
            co = new ConfigOptions();
            co.colTitle = "Printer Logging";
            co.colValue = itemp;
            switch (itemp)
            {
                case 0:
                    co.colDescription = "OFF";
                    break;
                case 1:
                    co.colDescription = "ON";
                    break;
                default:
                    co.colDescription = string.Format("Unknown {0}", itemp);
                    break;
            }
            cfg.Add(co);

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(21, 1).ToArray()), out itemp);
            co = new ConfigOptions();
            co.colTitle = "RTD Item # Offset";
            co.colValue = itemp;
            switch (itemp)
            {
                case 0:
                    co.colDescription = "0";
                    break;
                case 1:
                    co.colDescription = "5,000";
                    break;
                case 2:
                    co.colDescription = "10,000";
                    break;
                case 3:
                    co.colDescription = "15,000";
                    break;
                default:
                    co.colDescription = string.Format("Unknown {0}", itemp);
                    break;
            }
            cfg.Add(co);

            int.TryParse(SerialPort.AsciiByteArrayToString(packet.GetRange(22, 1).ToArray()), out itemp);
            co = new ConfigOptions();
            co.colTitle = "Intensity Mode (*Multicast only)";
            co.colValue = itemp;
            switch (itemp)
            {
                case 0:
                    co.colDescription = "Manual";
                    break;
                case 1:
                    co.colDescription = "Automatic";
                    break;
                default:
                    co.colDescription = string.Format("Unknown {0}", itemp);
                    break;
            }
            cfg.Add(co);

            AddStatusMessage("DIVE_CONFIG processed");

            // The settings are reported before the handshake check, so the host sees them even
            // when this reply completes the startup set.
            OnDiveConfigInfo(new DiveConfigEventArgs(cfg));

            if (_connectingtoTimer) { ConnectingResponseCheck(); }
        }

        private void Process_VERSION(List<byte> packet)
        {

            // The version is 40 characters starting at byte 11, trimmed. A shorter packet gives an
            // empty string, and the event then carries the fallback text.
            string sver = packet.Count() >= 50 ? SerialPort.AsciiByteArrayToString(packet.GetRange(11, 40).ToArray()) : string.Empty;

            _omniVersion = sver.Trim();
            OnVersionNumber((!string.IsNullOrEmpty(_omniVersion)) ? _omniVersion : "Unable to get Omnisport version");
        }

        /// <summary>
        /// Any ACK received while a heartbeat is outstanding counts as the heartbeat's
        /// acknowledgement.
        /// </summary>
        private void Process_ACK(List<byte> packet)
        {
            //no processing needed, but this need to not have the default command executed, which is unknown packet error (because packet not processed)

            //check if the ack is relating to the HEARTBEAT
            if (_heartbeatsent == true) { _gotacknak = true; }
        }

        /// <summary>
        /// The NAK code is the two-character sub field at bytes 5 and 6. Known codes are logged as
        /// non-debug errors and raise ErrorMessage. Like ACK, any NAK satisfies an outstanding
        /// heartbeat.
        /// </summary>
        private void Process_NAK(List<byte> packet)
        {
            //GUI_NAK

            string NAKCode = SerialPort.AsciiByteArrayToString(packet.GetRange(5, 2).ToArray());
            AddStatusMessage(string.Format("NAK received with code {0}", NAKCode));
            switch (NAKCode)
            {
                case "00":
                    AddErrorMessage("NAK General Error",false);
                    break;
                case "01":
                    AddErrorMessage("NAK Clock is running",false);
                    break;
                case "02":
                    AddErrorMessage("NAK Clock is stopped",false);
                    break;
                case "03":
                    AddErrorMessage("NAK Maximum value exceeded",false);
                    break;
                case "04":
                    AddErrorMessage("NAK Invalid lane number",false);
                    break;
                case "05":
                    AddErrorMessage("NAK Invalid request",false);
                    break;
                case "10":
                    AddErrorMessage("NAK Race record invalid",false);
                    break;
                case "11":
                    AddErrorMessage("NAK Race record not found", false);
                    break;
                default:
                    // Unknown codes use the one-argument overload, so they raise no ErrorMessage
                    // and appear in the history only with detailed logging.
                    AddErrorMessage(string.Format("Undefined NAK error message from Omnisport (error code {0})", NAKCode));
                    break;

            }

            //check if the nak is relating to the HEARTBEAT
            if (_heartbeatsent == true) { _gotacknak = true; }
        }

        private void Process_TOD(List<byte> packet)
        {

            //GUI_TOD
            string stempdate = SerialPort.AsciiByteArrayToString(packet.GetRange(11, 10).ToArray());
            // Console date at bytes 11 to 20 and time at 21 to 28, in the 24-hour form that
            // SET_TOD writes.
            string stemptime = SerialPort.AsciiByteArrayToString(packet.GetRange(21, 8).ToArray());

            // The console's date and time are parsed together with US culture; text that does not
            // match the format is ignored without a log line.
            DateTime dt;
            if (DateTime.TryParseExact(string.Format("{0} {1}", stempdate, stemptime), "MM/dd/yyyy HH:mm:ss", new CultureInfo("en-US"), DateTimeStyles.None, out dt))
            {
                // A difference of more than one minute in either direction, for example 90 s,
                // sends SET_TOD with this computer's clock.
                if ((dt - DateTime.Now).Duration() > TimeSpan.FromMinutes(1))
                {
                    //set the time
                    cR_GUI_SET_TOD pkt = new cR_GUI_SET_TOD();
                    SendPacket(pkt.GetDataString());
                }
            }

        }

        /// <summary>
        /// Ignores ACCESS replies that are too short or whose data does not start with the expected
        /// two digits. A matching reply records the console's ID and address, hands both addresses
        /// to the transport and marks the transport connected.
        /// </summary>
        private void Process_ACCESS(List<byte> packet)
        {
            //GUI_ACCESS
            //wait until we find our ACCESS packet
            string sactivepkt = System.Text.Encoding.UTF8.GetString(packet.ToArray());
            // The length check counts the decoded characters: data runs to byte 25, and the two
            // checksum bytes and the end marker make 29.
            Console.WriteLine(string.Format("processing ACCESS packet |{0}|",sactivepkt));

            if (sactivepkt.Length >= 29)
            {
                try
                {
                    // Only replies with 0 at byte 11 and 2 at byte 12 are taken; others are
                    // ignored without a log line.
                    if (SerialPort.AsciiByteArrayToString(packet.GetRange(11, 1).ToArray()) == "0" &&	
                        SerialPort.AsciiByteArrayToString(packet.GetRange(12, 1).ToArray()) == "2")
                            {
                                _sOmniTimerID = SerialPort.AsciiByteArrayToString(packet.GetRange(13, 1).ToArray());
                                string ip = SerialPort.AsciiByteArrayToString(packet.GetRange(14, 12).ToArray());
                            
                                int octet1;
                                int octet2;
                                int octet3;
                                int octet4;
                                // The 12-digit address holds three digits per octet, so 005 parses
                                // to 5 and leading zeros are dropped.
                                int.TryParse(ip.Substring(0, 3), out octet1);
                                int.TryParse(ip.Substring(3, 3), out octet2);
                                int.TryParse(ip.Substring(6, 3), out octet3);
                                int.TryParse(ip.Substring(9, 3), out octet4);
                                _omniIPAddress = string.Format("{0}.{1}.{2}.{3}", octet1, octet2, octet3, octet4);

                                // After the addresses are assigned, the transport is marked
                                // connected so SendPacket will send again.
                                comobject.AssignIPAddresses(_omniIPAddress, _computeripaddress);

                                comobject.IsConnected = true;
                            }
                }
                catch (Exception ex)
                {
                    AddErrorMessage(String.Format("Process_ACCESS - Error: Problem finding the Omnisport on the network: {0}",ex.Message));
                    AddErrorMessage("Problem finding the Omnisport on the network",false);
                    AddErrorMessage(ex.Message);
                    if (ex.InnerException != null) { AddErrorMessage(ex.InnerException.ToString()); }

                    // Only the address is cleared on failure; the timer ID read before the error
                    // is kept.
                    _omniIPAddress = string.Empty;
                }
            }
            else
            {
                Console.WriteLine(string.Format("ignored packet {0} with length of {1}",sactivepkt,sactivepkt.Length));
            }

        }

        /// <summary>
        /// Every On method invokes its handlers directly, so they run on whichever thread raised
        /// them: the host, a timer tick or the receive callback.
        /// </summary>
        protected virtual void OnVersionNumber(string sVersionNumber)
        {
            if (VersionNumber != null)
            {
                VersionNumber(sVersionNumber);
            }
        }

        protected virtual void OnErrorMessage(string sErrorMessage)
        {
            if (ErrorMessage != null)
            {
                ErrorMessage(sErrorMessage);
            }
        }

        protected virtual void OnStatusMessage(string sMessage)
        {
            if (StatusMessage != null)
            {
                StatusMessage(sMessage);
            }
        }


        protected virtual void OnJudgeStatus(JudgeStatusEventArgs eStatus)
        {
            if (JudgeStatus != null)
            {
                JudgeStatus(this, eStatus);
            }
        }

        protected virtual void OnReceiveAward(AwardEventArgs eAward)
        {
            if (ReceiveAward != null)
            {
                ReceiveAward(this,eAward);
            }
        }

        /// <summary>
        /// Called only from the heartbeat tick, so Connected handlers run on a timer thread.
        /// </summary>
        protected virtual void OnConnected()
        {
            if (Connected!=null) { Connected(this,EventArgs.Empty);}
        }

        /// <summary>
        /// Raised from Disconnect on the caller's thread, which is a timer thread when the
        /// connection timeout fires.
        /// </summary>
        protected void OnDisconnect()
        {
            if (Disconnected!=null) { Disconnected(this,EventArgs.Empty);}
        }

        protected void OnErrorConnecting()
        {
            if (ErrorConnecting != null) { ErrorConnecting(this, EventArgs.Empty); }
        }

        protected void OnDiveConfigInfo(DiveConfigEventArgs cfgargs)
        {
            if (DiveConfigInfo != null) {DiveConfigInfo(this, cfgargs); }
        }

        #endregion
    }
}

/*
 * Connect binds a UDP socket to this computer's port on every interface and starts a background
 * thread. That thread feeds datagrams to a cPacketFramer and raises PacketReceived for each whole
 * frame, after which Connect asks the owner for access. SendPacket writes ASCII to the current
 * console endpoint: first the broadcast address, later the one given to AssignIPAddresses.
 * Disconnect closes the socket, which ends the reading thread.
 */
using System;
using System.Configuration;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace libPrivifen
{
    /// <summary>
    /// The network link to the console, over UDP. Connect raises RequestAccess; until the console's
    /// ACCESS reply hands its address to AssignIPAddresses, packets go to the broadcast address.
    /// Setting IsConnected to true raises Connected. The host's appSettings may set
    /// libPrivifen.BroadcastAddress, libPrivifen.ConsolePort (where the console listens) and
    /// libPrivifen.ComputerPort (where this computer listens).
    /// </summary>
    public class cObdeniaNetwork : iObdeniaComObjects
    {
        public event EventHandler<StatusMessageEventArgs> StatusMessage;
        public event EventHandler<PacketEventArgs> PacketReceived;
        public event EventHandler Connected;
        public event EventHandler ErrorConnecting;
        public event EventHandler RequestAccess;

        private readonly cPacketFramer _framer = new cPacketFramer();
        private UdpClient _udp;
        private IPEndPoint _console;
        private bool _isconnected = false;

        public string SerialCOMPort { get; set; }

        public bool IsConnected
        {
            get { return _isconnected; }
            set
            {
                // Connected fires only on a change from false to true; setting true again raises
                // nothing.
                bool opened = value && !_isconnected;
                _isconnected = value;
                if (opened) { Connected?.Invoke(this, EventArgs.Empty); }
            }
        }

        private static string Setting(string name, string defaultValue)
        {
            // Looks up a key such as libPrivifen.ConsolePort; a missing key falls back to the
            // default.
            return ConfigurationManager.AppSettings["libPrivifen." + name] ?? defaultValue;
        }

        /// <summary>
        /// Read again on each use, so the broadcast endpoint and the assigned endpoint share the
        /// same setting.
        /// </summary>
        private static int ConsolePort { get { return int.Parse(Setting("ConsolePort", "21000")); } }

        public void Connect()
        {
            try
            {
                // Fails if the port is taken; the catch then reports it and raises
                // ErrorConnecting, and RequestAccess is not raised.
                _udp = new UdpClient(new IPEndPoint(IPAddress.Any, int.Parse(Setting("ComputerPort", "21001"))));
                _udp.EnableBroadcast = true;
                _console = new IPEndPoint(IPAddress.Parse(Setting("BroadcastAddress", "255.255.255.255")), ConsolePort);
                // The thread gets this socket as its argument, so it keeps reading the socket even
                // after Disconnect sets the field to null.
                new Thread(ReceiveLoop) { IsBackground = true }.Start(_udp);
            }
            catch (Exception ex)
            {
                OnStatusMessage(string.Format("Unable to open the network link: {0}", ex.Message), false);
                ErrorConnecting?.Invoke(this, EventArgs.Empty);
                return;
            }
            OnStatusMessage(string.Format("Looking for the Omnisport at {0}", _console), true);
            // Raised after the thread has started, so the console's reply can be received.
            RequestAccess?.Invoke(this, EventArgs.Empty);
        }

        public void AssignIPAddresses(string consoleAddress, string computerAddress)
        {
            // Only the address changes; the console port stays the configured one.
            _console = new IPEndPoint(IPAddress.Parse(consoleAddress), ConsolePort);
            OnStatusMessage(string.Format("Omnisport found at {0}, this computer is {1}", _console, computerAddress), true);
        }

        public void SendPacket(string packet)
        {
            byte[] data = Encoding.ASCII.GetBytes(packet);
            _udp.Send(data, data.Length, _console);
        }

        public void Disconnect()
        {
            // Raises no event.
            _isconnected = false;
            if (_udp != null)
            {
                // Closing makes the blocked Receive throw, which ends ReceiveLoop.
                _udp.Close();
                _udp = null;
            }
        }

        private void ReceiveLoop(object udp)
        {
            try
            {
                while (true)
                {
                    IPEndPoint from = null;
                    byte[] data = ((UdpClient)udp).Receive(ref from);
                    // A datagram may hold part of a frame or several frames; the framer carries a
                    // partial frame over to the next datagram.
                    foreach (var frame in _framer.Add(data, data.Length))
                    {
                        PacketReceived?.Invoke(this, new PacketEventArgs(frame));
                    }
                }
            }
            catch (Exception)
            {
                // The link was closed.
            }
        }

        private void OnStatusMessage(string message, bool isDebug)
        {
            StatusMessage?.Invoke(this, new StatusMessageEventArgs(message, isDebug));
        }
    }
}

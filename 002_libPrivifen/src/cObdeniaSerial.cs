using System;
using System.Text;
using ZylSoft.Serial;

namespace libPrivifen
{
    /// <summary>
    /// The RS232 link to the console, on the port that SerialCOMPort names (COMn). Connect raises
    /// Connected once the port is open, or ErrorConnecting when it can't be opened.
    /// </summary>
    public class cObdeniaSerial : iObdeniaComObjects
    {
        public event EventHandler<StatusMessageEventArgs> StatusMessage;
        public event EventHandler<PacketEventArgs> PacketReceived;
        public event EventHandler Connected;
        public event EventHandler ErrorConnecting;
        /// <summary>
        /// Never raised: the console on the port needs no ACCESS request.
        /// </summary>
        public event EventHandler RequestAccess { add { } remove { } }

        private readonly cPacketFramer _framer = new cPacketFramer();
        private SerialPort _port;

        public bool IsConnected { get; set; }
        public string SerialCOMPort { get; set; }

        public void Connect()
        {
            try
            {
                _port = new SerialPort() { Port = (SerialCommPort)Enum.Parse(typeof(SerialCommPort), SerialCOMPort ?? string.Empty, true) };
                _port.Received += Port_Received;
                _port.Open();
            }
            catch (Exception ex)
            {
                _port = null;
                StatusMessage?.Invoke(this, new StatusMessageEventArgs(string.Format("Unable to open {0}: {1}", SerialCOMPort, ex.Message), false));
                ErrorConnecting?.Invoke(this, EventArgs.Empty);
                return;
            }
            IsConnected = true;
            Connected?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// An RS232 link goes to the one console on the port; it has no addresses.
        /// </summary>
        public void AssignIPAddresses(string consoleAddress, string computerAddress) { }

        public void SendPacket(string packet)
        {
            _port.Write(Encoding.ASCII.GetBytes(packet));
        }

        public void Disconnect()
        {
            IsConnected = false;
            if (_port != null)
            {
                _port.Close();
                _port = null;
            }
        }

        private void Port_Received(object sender, ReceivedEventArgs e)
        {
            foreach (var frame in _framer.Add(e.Data, e.Data.Length))
            {
                PacketReceived?.Invoke(this, new PacketEventArgs(frame));
            }
        }
    }
}

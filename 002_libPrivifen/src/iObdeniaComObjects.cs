using System;

namespace libPrivifen
{
    /// <summary>
    /// The link to the console, over the network (cObdeniaNetwork) or RS232 (cObdeniaSerial).
    /// PacketReceived carries one SOH…EOT frame at a time.
    /// </summary>
    public interface iObdeniaComObjects
    {
        event EventHandler<StatusMessageEventArgs> StatusMessage;
        event EventHandler<PacketEventArgs> PacketReceived;
        event EventHandler Connected;
        event EventHandler ErrorConnecting;
        event EventHandler RequestAccess;

        bool IsConnected { get; set; }
        string SerialCOMPort { get; set; }

        void Connect();
        void Disconnect();
        void SendPacket(string packet);
        void AssignIPAddresses(string consoleAddress, string computerAddress);
    }
}

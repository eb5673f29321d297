/*
 * Event data carrying one packet as a list of bytes, stored by reference without copying.
 */
using System;
using System.Collections.Generic;

namespace libPrivifen
{
    public class PacketEventArgs : EventArgs
    {
        public List<byte> Packet { get; set; }
        public PacketEventArgs(List<byte> packet)
        {
            Packet = packet;
        }
    }
}

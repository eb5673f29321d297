/*
 * Event data holding two string lists, one for sent and one for received packets; both references
 * are stored as passed, without checks, so either may be null.
 */
using System;
using System.Collections.Generic;

namespace libPrivifen
{
    public class GetPacketEventArgs : EventArgs
    {
        public List<String> SentPackets { get; set;}
        public List<String> ReceivedPackets { get; set; }

        public GetPacketEventArgs(List<String> sent, List<String> received)
        {
            SentPackets = sent;
            ReceivedPackets = received;
        }
    }
}

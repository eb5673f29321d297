/*
 * Event data carrying a single Globals.ConnectionTypeEnum value, which the constructor sets and
 * the setter can later change.
 */
using System;

namespace libPrivifen
{
    public class ConnectionTypeEventArgs : EventArgs
    {
        public Globals.ConnectionTypeEnum ConnectionType { get; set; }

        public ConnectionTypeEventArgs(Globals.ConnectionTypeEnum ctype)
        {
            ConnectionType = ctype;
        }
    }
}

/*
 * Event data for a selected port name; the constructor sets nothing, so SelectedPort stays null
 * until it is assigned.
 */
using System;

namespace libPrivifen
{
    public class PortChangedEventArgs : EventArgs
    {
        public String SelectedPort { get; set; }

        public PortChangedEventArgs()
        {

        }
    }
}

/*
 * Event data carrying the text of a status message and a flag that marks it as a debug message.
 */
using System;

namespace libPrivifen
{
    public class StatusMessageEventArgs : EventArgs
    {
        public String StatusMessage { get; set; }
        public bool IsDebugMessage { get; set; }

        /// <summary>
        /// With only a message, the event counts as a normal message and IsDebugMessage stays
        /// false.
        /// </summary>
        public StatusMessageEventArgs(String msg)
        {
            StatusMessage = msg;
            IsDebugMessage = false;
        }

        public StatusMessageEventArgs(String msg, bool isdebug)
        {
            StatusMessage = msg;
            IsDebugMessage = isdebug;
        }
    }
}

/*
 * Event data holding a list of status message strings, stored by reference exactly as the caller
 * passes it.
 */
using System;
using System.Collections.Generic;

namespace libPrivifen
{
    public class GetStatusMessagesArgs : EventArgs
    {
        public List<String> AllMessages { get; set; }
        public GetStatusMessagesArgs(List<String> allmsgs)
        {
            AllMessages = allmsgs;
        }
    }
}

namespace libPrivifen
{
    public static class Globals
    {
        /// <summary>
        /// Connect opens the RS232 link for RS232 and the network link for anything else.
        /// </summary>
        public enum ConnectionTypeEnum
        {
            NETWORK = 0,
            RS232 = 1
        }

        /// <summary>
        /// The value is the two-character update code of the scoreboard packet.
        /// </summary>
        public enum PacketTypeEnum
        {
            NONE = 0,
            NEWDIVER = 1,
            DIVESCORED = 2,
            BALK = 3,
            FAILEDDIVE = 4,
            ABORT = 5,
            UPDATED = 6
        }

        /// <summary>
        /// The 4-digit type codes of the packets sent to the console.
        /// </summary>
        public enum SentPacketTypeEnum
        {
            R_GUI_STARTUP = 2,
            R_GUI_HEARTBEAT = 3,
            R_GUI_RESET = 5,
            R_GUI_SET_TOD = 55,
            R_GUI_SET_JUDGES = 60,
            R_GUI_DIVE_SCOREBOARD = 61,
            R_GUI_SET_JSCORE = 62,
            R_GUI_VERSION = 900,
            R_GUI_ACCESS = 901
        }

        /// <summary>
        /// The 4-digit type codes of the packets the console sends. None is 0, since Enum.TryParse
        /// leaves 0 when it fails.
        /// </summary>
        public enum ReceivedPacketTypeEnum
        {
            GUI_ACK = 1,
            GUI_NAK = 4,
            GUI_BATTERY = 10,
            GUI_EVENT_HEAT = 11,
            GUI_TOD = 56,
            GUI_JUDGE_STATUS = 63,
            GUI_DIVE_JUDGE = 64,
            GUI_DIVE_CONFIG = 65,
            GUI_VERSION = 900,
            GUI_ACCESS = 901
        }
    }
}

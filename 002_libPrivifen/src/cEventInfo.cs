/*
 * Holds one event's details as plain settable values; the strings start empty rather than null,
 * and the numbers start at zero.
 */
namespace libPrivifen
{
    public class cEventInfo
    {
        public string EventName { get; set; } = string.Empty;
        public string BoardLevel { get; set; } = string.Empty;
        public int CurrentRound { get; set; }
        public int iEventNmbr { get; set; }
        public string sEventNmbr { get; set; } = string.Empty;
        public string EventStage { get; set; } = string.Empty;
        public int NumJudges { get; set; }
    }
}

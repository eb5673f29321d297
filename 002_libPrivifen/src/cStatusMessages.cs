namespace libPrivifen
{
    /// <summary>
    /// One line of the message history; debug lines show only with DetailedLogging.
    /// </summary>
    public class cStatusMessages
    {
        public bool IsDebug { get; set; }
        public string StatusMessage { get; set; }

        public cStatusMessages(bool isDebug, string message)
        {
            IsDebug = isDebug;
            StatusMessage = message;
        }
    }
}

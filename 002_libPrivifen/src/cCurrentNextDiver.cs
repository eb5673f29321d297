namespace libPrivifen
{
    /// <summary>
    /// The current or next diver on the scoreboard. Strings start empty, since the scoreboard
    /// packet trims them.
    /// </summary>
    public class cCurrentNextDiver
    {
        public string DiverName { get; set; } = string.Empty;
        public int DiverOrder { get; set; }
        public int LeaderboardRank { get; set; }
        public string TeamName { get; set; } = string.Empty;
        public float TotalScore { get; set; }
        /// <summary>
        /// The dive as callers give it, number and position letter together, such as 105B.
        /// </summary>
        public string DiveNumAndPos { get; set; } = string.Empty;
        public float DiveDD { get; set; }
        public string DiveDesc { get; set; } = string.Empty;
        public float DiveTotal { get; set; }

        /// <summary>
        /// The dive number: 105 of 105B.
        /// </summary>
        public string DiveNmbr
        {
            get { return DivePos.Length == 0 ? Dive : Dive.Substring(0, Dive.Length - 1); }
        }

        /// <summary>
        /// The position letter: B of 105B, empty when the dive ends in no letter.
        /// </summary>
        public string DivePos
        {
            get { return Dive.Length > 0 && char.IsLetter(Dive[Dive.Length - 1]) ? Dive.Substring(Dive.Length - 1) : string.Empty; }
        }

        private string Dive { get { return (DiveNumAndPos ?? string.Empty).Trim(); } }
    }
}

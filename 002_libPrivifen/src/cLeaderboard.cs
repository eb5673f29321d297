namespace libPrivifen
{
    /// <summary>
    /// One leaderboard or overtake slot of the scoreboard; a new one is an empty slot.
    /// </summary>
    public class cLeaderboard
    {
        public int Rank { get; set; }
        public int DiverOrder { get; set; }
        public string DiverName { get; set; } = string.Empty;
        public string TeamName { get; set; } = string.Empty;
        public float TotalScore { get; set; }
        public bool DiveCompleted { get; set; }
        public bool HasData { get; set; }
    }
}

/*
 * Holds one diver's standing in a contest: running order, name, team, total score, gaps to the top
 * three places, rank and whether the diver has dived this round. Each property reads and writes
 * its private field directly with no checks, so any consistency between score, gaps and rank is
 * left to whoever sets them.
 */
namespace libPrivifen
{
    public class cDiver
    {
        #region Variables
        private int _iDiverOrder;               // Diver order.
        private string _sDiverName;             // Diver's name.
        private string _sTeam;                  // Diver's team.
        private float _fTotalScore;             // Diver's total score.
        private float _fPtsBehind1;             // Diver's points behind, 1st place.
        private float _fPtsBehind2;             // Diver's points behind, 2nd place.
        private float _fPtsBehind3;             // Diver's points behind, 3rd place.
        private int _irank;                     // Diver's Rank.
        private bool _bHasDoveThisRound;        // Has the diver dove in this round?
        #endregion
        #region Constructor
        /// <summary>
        /// Fields keep their language defaults until set: null name and team, zero order, score,
        /// gaps and rank, and false for the round flag.
        /// </summary>
        public cDiver() { /*Nothing to construct.*/ }
        #endregion
        #region Properties
        public int DiverOrder
        {
            get { return _iDiverOrder; }
            set { _iDiverOrder = value; }
        }
        public string DiverName
        {
            get { return _sDiverName; }
            set { _sDiverName = value; }
        }
        public string Team
        {
            get { return _sTeam; }
            set { _sTeam = value; }
        }
        public float TotalScore
        {
            get { return _fTotalScore; }
            set { _fTotalScore = value; }
        }
        /// <summary>
        /// Stored as given; the class does not derive these gaps from TotalScore, so they go stale
        /// if the score changes without them.
        /// </summary>
        public float PtsBehind1
        {
            get { return _fPtsBehind1; }
            set { _fPtsBehind1 = value; }
        }
        public float PtsBehind2
        {
            get { return _fPtsBehind2; }
            set { _fPtsBehind2 = value; }
        }
        public float PtsBehind3
        {
            get { return _fPtsBehind3; }
            set { _fPtsBehind3 = value; }
        }
        public int Rank
        {
            get { return _irank; }
            set { _irank = value; }
        }
        public bool HasDoveThisRound
        {
            get { return _bHasDoveThisRound; }
            set { _bHasDoveThisRound = value; }
        }
        #endregion
    }
}

/*
 * Event data pairing a judge number with that judge's award value, plus an UpdateTiming flag.
 */
using System;

namespace libPrivifen
{
    public class AwardEventArgs : EventArgs
    {
        public int JudgeNumber { get; set; }
        public float JudgeAward { get; set; }
        public bool UpdateTiming { get; set; }

        /// <summary>
        /// This overload leaves UpdateTiming false; use the three-argument form to set it.
        /// </summary>
        public AwardEventArgs(int judgenmbr, float award)
        {
            JudgeNumber = judgenmbr;
            JudgeAward = award;
            UpdateTiming = false;
        }

        public AwardEventArgs(int judgenmbr, float award, bool update)
        {
            JudgeNumber = judgenmbr;
            JudgeAward = award;
            UpdateTiming = update;
        }
    }
}

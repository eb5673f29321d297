/*
 * Event data pairing a judge number with an integer status code; the constructor sets both and
 * checks neither value's range.
 */
using System;

namespace libPrivifen
{
    public class JudgeStatusEventArgs : EventArgs
    {
        public int JudgeNumber { get; set; }
        public int JudgeStatus { get; set; }

        public JudgeStatusEventArgs(int judgenmbr, int stat)
        {
            JudgeNumber = judgenmbr;
            JudgeStatus = stat;
        }
    }
}

/*
 * Event data describing a dive by its number, description and DD value, plus an UpdateTiming flag.
 */
using System;

namespace libPrivifen
{
    public class DiveInfoEventArgs : EventArgs
    {
        public String DiveNumber { get; set; }
        public String DiveDesc { get; set; }
        public float DiveDD { get; set; }
        public bool UpdateTiming { get; set; }

        /// <summary>
        /// The parameter order puts DD before the description, which differs from the order of the
        /// properties; this overload leaves UpdateTiming false.
        /// </summary>
        public DiveInfoEventArgs(String DiveNumber, float DiveDD, String DiveDesc)
        {
            this.DiveNumber = DiveNumber;
            this.DiveDD = DiveDD;
            this.DiveDesc = DiveDesc;
            UpdateTiming = false;
        }

        /// <summary>
        /// The properties need this. here because the parameters have exactly the same names.
        /// </summary>
        public DiveInfoEventArgs(String DiveNumber, float DiveDD, String DiveDesc, bool UpdateTiming)
        {
            this.DiveNumber = DiveNumber;
            this.DiveDD = DiveDD;
            this.DiveDesc = DiveDesc;
            this.UpdateTiming = UpdateTiming;
        }
    }
}

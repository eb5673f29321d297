/*
 * Event data wrapping a list of ConfigOptions; the constructor stores the list reference it is
 * given, without copying it.
 */
using System;
using System.Collections.Generic;

namespace libPrivifen
{
    public class DiveConfigEventArgs : EventArgs
    {
        public List<ConfigOptions> ConfigOptionList { get; set; }

        public DiveConfigEventArgs(List<ConfigOptions> co)
        {
            ConfigOptionList = co;
        }
    }
}

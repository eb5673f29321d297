/*
 * Runs the host side from the terminal. Every library event is printed, and sample meet data is
 * loaded before Connect so the first scoreboard has content. Typed lines then drive awards and
 * scoreboard updates until end of input or "quit", and the program disconnects after that.
 */
using System;
using System.Globalization;
using libPrivifen;

namespace PrivifenExample
{
    /// <summary>
    /// Does the host's part with libPrivifen: connects to the console over the network, or over
    /// RS232 with "rs232 COMn", and prints every event. Typed lines: newdiver, divescored, balk,
    /// faileddive, abort or updated send the scoreboard; "award J A" sets judge J's award; quit.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            cPrivifenComm comm = new cPrivifenComm();
            comm.StatusMessage += s => Console.WriteLine("StatusMessage: " + s);
            comm.ErrorMessage += s => Console.WriteLine("ErrorMessage: " + s);
            comm.VersionNumber += s => Console.WriteLine("VersionNumber: " + s);
            comm.JudgeStatus += (o, e) => Console.WriteLine("JudgeStatus: judge {0} status {1}", e.JudgeNumber, e.JudgeStatus);
            comm.ReceiveAward += (o, e) => Console.WriteLine("ReceiveAward: judge {0} award {1}", e.JudgeNumber, e.JudgeAward);
            // Printed when Connected fires, along with the console address known at that moment.
            comm.Connected += (o, e) => Console.WriteLine("Connected to {0}", comm.OmniIPAddress);
            comm.Disconnected += (o, e) => Console.WriteLine("Disconnected");
            comm.ErrorConnecting += (o, e) => Console.WriteLine("ErrorConnecting");
            comm.DiveConfigInfo += (o, e) => e.ConfigOptionList.ForEach(c => Console.WriteLine("DiveConfigInfo: {0} = {1}", c.colTitle, c.colDescription));

            comm.ComputerIPAddress = "127.0.0.1";
            // "rs232 COM3" picks the serial link on COM3; anything else, including no arguments,
            // uses the network.
            if (args.Length > 1 && args[0] == "rs232")
            {
                comm.ConnectionType = Globals.ConnectionTypeEnum.RS232;
                comm.COMPort = args[1];
            }
            else
            {
                comm.ConnectionType = Globals.ConnectionTypeEnum.NETWORK;
            }
            // Set before Connect, so the event and divers are in place when the first update is
            // sent.
            comm.SetEventInformation("Women 1 Meter", "1M", 1, 5, "A", "F", 7);
            comm.CurrentNextDiver("CURRENT", 1, "Ann Lee", "North Shore", 0, "105B", "Forward 2 1/2 Somersaults Pike", 2.4f, 1, 0);
            comm.CurrentNextDiver("NEXT", 2, "Bea Roe", "East Side", 0, "201A", "Back Dive Straight", 1.7f, 2, 0);
            comm.AddLeaderboardDiver(1, 1, 1, "Ann Lee", "North Shore", 0, false);
            comm.SetOvertakePosition(1, 1, 0);
            comm.Connect();

            string line;
            // ReadLine returns null at end of input, which ends the loop just as "quit" does.
            while ((line = Console.ReadLine()) != null && line != "quit")
            {
                // "award 2 8.5" splits into three words: judge 2, award 8.5.
                string[] words = line.Split(' ');
                Globals.PacketTypeEnum type;
                if (words.Length == 3 && words[0] == "award")
                {
                    // The invariant culture reads "8.5" with a decimal point under any locale.
                    comm.SetJudgeAward(int.Parse(words[1]), float.Parse(words[2], CultureInfo.InvariantCulture), true);
                }
                else if (Enum.TryParse(line, true, out type))
                {
                    // Case is ignored, so "divescored" matches DIVESCORED and sends that
                    // scoreboard update.
                    comm.UpdateTimingSystem(type);
                }
            }
            comm.Disconnect();
            return 0;
        }
    }
}

/*
 * Drives a scoreboard gateway from the command line. It parses two ports and a description and
 * starts the gateway. It then sends a start list, a diver on the board, one scored dive and a
 * leaderboard, and prints the JSON the gateway returns for each of the four message types. Event
 * handlers are attached before ConnectScoreboard, so anything raised during start-up already
 * reaches the console. The process waits for Enter and calls Disconnect before returning 0.
 */
using System;
using libScoreboard;

namespace ScoreboardExample
{
    /// <summary>
    /// Does the host's part with libScoreboard: starts the server, sends a start list, the diver
    /// on the board, a scored dive and the leaderboard, prints the JSON of each, and stops on Enter.
    /// Arguments: beacon port, server port and a description of this computer.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            // With fewer than three arguments nothing is started and the exit code is 1; any
            // arguments after the third are ignored.
            if (args.Length < 3)
            {
                Console.WriteLine("usage: ScoreboardExample.exe <beacon port> <server port> <computer description>");
                return 1;
            }

            cScoreboardGateway gateway = new cScoreboardGateway();
            gateway.OnClientConnected += n => Console.WriteLine("OnClientConnected: {0}", n);
            gateway.OnClientDisconnected += n => Console.WriteLine("OnClientDisconnected: {0}", n);
            gateway.OnBeaconError += s => Console.WriteLine("OnBeaconError: " + s);
            gateway.OnTCPError += (code, s) => Console.WriteLine("OnTCPError: {0} {1}", code, s);
            gateway.OnUpdateConnectionCount += n => Console.WriteLine("OnUpdateConnectionCount: {0}", n);

            // short.Parse throws on a non-numeric port or on one above 32767, for example 40000,
            // which ends the program before anything is sent.
            gateway.ConnectScoreboard(short.Parse(args[0]), short.Parse(args[1]), args[2]);
            Console.WriteLine("IsListening: {0}", gateway.IsListening());

            gateway.SetEventInfo("Women 1 Meter", 6, 5, 3, "1M");
            gateway.AddStartListDiver("Ann", "Lee", 1, "NSC", "North Shore", "", "", "ann.png", "nsc.png");
            gateway.AddStartListDiver("Bea", "Roe", 2, "ESC", "East Side", "", "", "bea.png", "esc.png");
            gateway.AddStartListDiver("Kim", "Park", 3, "LHS", "Lake High", "Joy", "Park", "kim.png", "lhs.png");
            gateway.SendStartList();
            gateway.SendDiverOnBoard("Bea", "Roe", "ESC", "East Side", "1M", 1, 0f, "201A", 1.5f, "Back Dive Straight", 2, "", "");
            gateway.SendScoredDive("Ann", "Lee", "NSC", "North Shore", "1M", 1, "105B", 2.4f, "Forward 2 1/2 Somersaults Pike",
                1, "", "", 7f, 7.5f, 7f, 6.5f, 7f, 0f, 0f, 0f, 0f, 50.4f, 50.4f);
            // The leaderboard follows the same order as the start list: InitializeLeaderboard
            // first, then the rows, and SendLeaderboard only after the last row.
            gateway.InitializeLeaderboard(1);
            gateway.AddLeaderboardDiver("Ann", "Lee", "NSC", "North Shore", "", "", 50.4f, 1, 1, false, true);
            gateway.AddLeaderboardDiver("Bea", "Roe", "ESC", "East Side", "", "", 0f, 2, 2, false, false);
            gateway.AddLeaderboardDiver("Kim", "Park", "LHS", "Lake High", "Joy", "Park", 0f, 3, 3, false, false);
            gateway.SendLeaderboard();

            // These are queried only after all four sends; the strings are the type names that
            // GetJSONData is asked for.
            foreach (string type in new[] { "startlist", "nextdiver", "scoreddive", "leaderboard" })
            {
                Console.WriteLine("{0}: {1}", type, gateway.GetJSONData(type));
            }

            Console.WriteLine("Connect a display to port {0}; press Enter to stop.", args[1]);
            // Blocks until Enter so that displays can connect while the server runs; Disconnect is
            // reached only after that.
            Console.ReadLine();
            gateway.Disconnect();
            return 0;
        }
    }
}

using System;
using libSwiss;

namespace SwissMonitorExample
{
    /// <summary>
    /// Does what the host program does with libSwiss: watches a SWISS timing event file and
    /// prints what the gateway reports. Arguments: the folder and the file name.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.WriteLine("usage: SwissMonitorExample.exe <folder> <file name>");
                return 1;
            }

            cSwissGateway gateway = new cSwissGateway();
            gateway.MonitorStatusMessage += s => Console.WriteLine("MonitorStatusMessage: " + s);
            gateway.MonitorError += s => Console.WriteLine("MonitorError: " + s);
            gateway.MonitorData += s => Console.WriteLine("MonitorData: " + s);

            gateway.SetEventFile(args[0], args[1]);
            Console.WriteLine("GetEventAndCurrentDiverData: " + gateway.GetEventAndCurrentDiverData());

            gateway.EnableMonitor();
            Console.WriteLine("Save the event file to see its data; press Enter to stop.");
            Console.ReadLine();
            gateway.DisableMonitor();
            return 0;
        }
    }
}

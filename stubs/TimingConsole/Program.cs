// Stand-in for the diving timing console, a device that can't be had here. It lets libPrivifen
// run: it listens on UDP on loopback or on a serial device path, prints every packet it receives
// and answers as cPrivifenComm's Process_* methods read the console's packets:
//   ACCESS -> ACCESS reply ("0", "2", timer id 1, its own address 127.0.0.1 in 12 digits)
//   STARTUP -> BATTERY, EVENT_HEAT and DIVE_CONFIG;  HEARTBEAT -> ACK and JUDGE_STATUS
//   VERSION -> VERSION (40 characters);  anything else -> ACK
// Typed lines send what the console sends by itself:
//   award <judge> <award>   a judge's award (DIVE_JUDGE)
//   nak <code>              a NAK with a two-digit code
//   tod [minutes]           its time of day (TOD), set ahead by the minutes given
// Start: TimingConsole.exe udp [port]   (port: libPrivifen.ConsolePort, 21000 by default)
//        TimingConsole.exe serial <device path>
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using libPrivifen;
using ZylSoft.Serial;
using Code = libPrivifen.Globals.ReceivedPacketTypeEnum;

namespace TimingConsole
{
    public static class Program
    {
        private static Action<byte[]> send;

        public static int Main(string[] args)
        {
            if (args.Length > 0 && args[0] == "udp")
            {
                UdpClient udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, args.Length > 1 ? int.Parse(args[1]) : 21000));
                IPEndPoint peer = null;
                send = data => udp.Send(data, data.Length, peer);
                Listen(buffer => { byte[] data = udp.Receive(ref peer); data.CopyTo(buffer, 0); return data.Length; });
                Console.WriteLine("Listening on UDP {0}", udp.Client.LocalEndPoint);
            }
            else if (args.Length > 1 && args[0] == "serial")
            {
                // One stream each way: a FileStream's buffer is not shared safely by two threads.
                FileStream output = new FileStream(args[1], FileMode.Open, FileAccess.Write, FileShare.ReadWrite);
                FileStream input = new FileStream(args[1], FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                send = data => { output.Write(data, 0, data.Length); output.Flush(); };
                Listen(buffer => input.Read(buffer, 0, buffer.Length));
                Console.WriteLine("Listening on {0}", args[1]);
            }
            else
            {
                Console.WriteLine("usage: TimingConsole.exe udp [port] | serial <device path>");
                return 1;
            }

            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 3 && words[0] == "award")
                {
                    Send(Code.GUI_DIVE_JUDGE, words[1].PadLeft(2, '0'), float.Parse(words[2], CultureInfo.InvariantCulture).JudgeString());
                }
                else if (words.Length == 2 && words[0] == "nak")
                {
                    Send(Code.GUI_NAK, words[1].PadLeft(2, '0'), string.Empty);
                }
                else if (words.Length > 0 && words[0] == "tod")
                {
                    DateTime now = DateTime.Now.AddMinutes(words.Length > 1 ? double.Parse(words[1], CultureInfo.InvariantCulture) : 0);
                    Send(Code.GUI_TOD, "00", now.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + now.ToString("HH:mm:ss", CultureInfo.InvariantCulture));
                }
                else
                {
                    Console.WriteLine("type: award <judge> <award> | nak <code> | tod [minutes]");
                }
            }
            return 0;
        }

        /// <summary>
        /// Reads on a background thread, cuts the bytes into SOH…EOT frames and answers each one.
        /// </summary>
        private static void Listen(Func<byte[], int> read)
        {
            Thread reader = new Thread(() =>
            {
                byte[] buffer = new byte[4096];
                StringBuilder frame = null;
                int count;
                while ((count = read(buffer)) > 0)
                {
                    for (int i = 0; i < count; i++)
                    {
                        if (buffer[i] == 1) { frame = new StringBuilder(); }
                        if (frame == null) { continue; }
                        frame.Append((char)buffer[i]);
                        if (buffer[i] == 4)
                        {
                            Answer(frame.ToString());
                            frame = null;
                        }
                    }
                }
            });
            reader.IsBackground = true;
            reader.Start();
        }

        private static void Answer(string packet)
        {
            Console.WriteLine("R " + SerialPort.ReplaceControlCharacters(packet));
            switch (packet.Length >= 5 ? packet.Substring(1, 4) : string.Empty)
            {
                case "0901": // ACCESS
                    Send(Code.GUI_ACCESS, "00", "021127000000001");
                    break;
                case "0002": // STARTUP: battery on external power and full; event 5 A, round 3, heat 1; the display settings
                    Send(Code.GUI_BATTERY, "00", "11");
                    Send(Code.GUI_EVENT_HEAT, "00", "0005A301");
                    Send(Code.GUI_DIVE_CONFIG, "00", "081030112001");
                    break;
                case "0003": // HEARTBEAT: seven judges, all active
                    Send(Code.GUI_ACK, "00", string.Empty);
                    Send(Code.GUI_JUDGE_STATUS, "00", "1111111");
                    break;
                case "0900": // VERSION
                    Send(Code.GUI_VERSION, "00", "Timing console stand-in 1.0".PadRight(40));
                    break;
                default:
                    Send(Code.GUI_ACK, "00", string.Empty);
                    break;
            }
        }

        private static void Send(Code code, string field, string data)
        {
            string body = string.Format("{0:0000}{1}{2:000}\u0002{3}", (int)code, field, data.Length, data);
            send(Encoding.ASCII.GetBytes("\u0001" + body + body.CalculateCRC() + "\u0004"));
            Console.WriteLine("S " + SerialPort.ReplaceControlCharacters(body));
        }
    }
}

// Console start of the scale stand-in: WaageStandIn.exe <protocol> <port> [load-kg]
// protocol: bosche | kern | kxs | mettler | rhewa | s7. Lines on standard input change the state:
// "load 12.5" (weight on the platform), "moving on|off", "silent on|off", "show".
// WaageStandIn.exe ftp <port> <folder> [user] [password]: the checkweigher's FTP server (FtpStandIn) over a folder.
using System;
using System.Globalization;

namespace belnetor.Stubs.WaageStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: WaageStandIn <bosche|kern|kxs|mettler|rhewa|s7> <port> [load-kg]");
                return 2;
            }
            if (args[0] == "ftp" && args.Length > 2)
            {
                var ftp = new FtpStandIn(int.Parse(args[1], CultureInfo.InvariantCulture), args[2],
                    args.Length > 3 ? args[3] : "waage", args.Length > 4 ? args[4] : "waage");
                ftp.Start();
                Console.WriteLine("ftp on 127.0.0.1:{0} over {1}", ftp.Port, ftp.Root);
                while (Console.ReadLine() != null) { }
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
                return 0;
            }
            var scale = new ScaleStandIn(args[0], int.Parse(args[1], CultureInfo.InvariantCulture));
            if (args.Length > 2)
                scale.Load = decimal.Parse(args[2], CultureInfo.InvariantCulture);
            scale.Start();
            Console.WriteLine("{0} scale on 127.0.0.1:{1}{2}, load {3} kg", scale.Protocol, scale.Port,
                scale.Protocol == "s7" ? " (commands on " + (scale.Port + 1) + ")" : "", scale.Load.ToString(CultureInfo.InvariantCulture));
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] parts = line.Trim().Split(' ');
                if (parts[0] == "load" && parts.Length > 1) scale.Load = decimal.Parse(parts[1], CultureInfo.InvariantCulture);
                else if (parts[0] == "moving" && parts.Length > 1) scale.Moving = parts[1] == "on";
                else if (parts[0] == "silent" && parts.Length > 1) scale.Silent = parts[1] == "on";
                Console.WriteLine("gross {0} tare {1} net {2}{3}", scale.Gross.ToString(CultureInfo.InvariantCulture), scale.Tare.ToString(CultureInfo.InvariantCulture),
                    scale.Net.ToString(CultureInfo.InvariantCulture), scale.Moving ? " moving" : "");
            }
            // no console input (e.g. started in the background): keep serving until killed
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            return 0;
        }
    }
}

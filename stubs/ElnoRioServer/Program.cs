// Starts the stand-in ElnoRio server (see ElnoRioServer.cs) on this machine.
using System;
using System.IO;
using System.Threading;

namespace ElnoRioServer
{
    static class Program
    {
        /// <summary>
        /// Arguments: [world file] [control port] [trading port] [feed port]; defaults world.txt
        /// beside the program and ports 26601, 26605, 26602.
        /// </summary>
        static void Main(string[] args)
        {
            var world = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "world.txt");
            Func<int, int, int> port = (n, d) => args.Length > n ? int.Parse(args[n]) : d;
            using (var server = new Server(world, port(1, 26601), port(2, 26605), port(3, 26602)))
            {
                Console.WriteLine("ElnoRio stand-in server: ctrl.host=localhost:" + server.ControlPort +
                    " acct.host=localhost:" + server.TradingPort + " feed.host=localhost:" + server.FeedPort);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}

// STAND-IN for the Ethernet modules that GenericComm.TibboPort finds and sets up (devices, not
// rebuilt). It answers the module's side of the dialogue (shared/tibbo-dialogue.md) on
// 127.0.0.1:65535 for one or more modules, replying to the sender's address and port. Setup
// commands change a module's IP, owner and device name; a module can be told to refuse login.
// Run: mono TibboModule.exe MAC/port/ip/owner/device [...]
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Stubs
{
    public class TibboModule : IDisposable
    {
        public class Module
        {
            public string MAC, Port, IP, Owner, Device;
            public bool RefuseLogin;
        }

        public readonly List<Module> Modules = new List<Module>();
        private readonly UdpClient socket;
        private Module selected;

        public TibboModule(int port = 65535)
        {
            socket = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
            new Thread(Run) { IsBackground = true }.Start();
        }

        public static void Main(string[] args)
        {
            using (TibboModule stub = new TibboModule())
            {
                foreach (string arg in args)
                {
                    string[] f = arg.Split('/');
                    stub.Modules.Add(new Module { MAC = f[0], Port = f[1], IP = f[2], Owner = f[3], Device = f[4] });
                }
                Console.WriteLine("Ethernet module stand-in on 127.0.0.1:65535, " + stub.Modules.Count + " module(s)");
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public void Dispose()
        {
            socket.Close();
        }

        private void Run()
        {
            try
            {
                while (true)
                {
                    IPEndPoint from = null;
                    string command = Encoding.ASCII.GetString(socket.Receive(ref from));
                    lock (this)
                    {
                        foreach (string reply in Answer(command))
                        {
                            byte[] bytes = Encoding.ASCII.GetBytes(reply);
                            socket.Send(bytes, bytes.Length, from);
                        }
                    }
                }
            }
            catch (ObjectDisposedException) { }
            catch (SocketException) { }
        }

        private Module Find(string mac)
        {
            return Modules.FirstOrDefault(m => m.MAC == mac);
        }

        /// <summary>
        /// Replies to one command: 'A' moves the dialogue on, 'R' refuses; an unknown module or
        /// a command with no module selected gets no reply.
        /// </summary>
        private IEnumerable<string> Answer(string command)
        {
            if (command == "X") return Modules.Select(m => "A" + string.Join("/", m.MAC, m.Port, m.IP, "", m.Owner, m.Device));
            if (command.StartsWith("W"))
            {
                selected = Find(command.Substring(1));
                return selected == null ? new string[0] : new[] { "A" };
            }
            if (command.StartsWith("A"))
            {
                string[] parts = command.Substring(1).Split(new[] { "//" }, StringSplitOptions.None);
                Module target = Find(parts[0]);
                if (target == null || parts.Length != 2) return new string[0];
                target.IP = parts[1];
                return new[] { "A" };
            }
            if (selected == null) return new string[0];
            if (command == "L") return new[] { selected.RefuseLogin ? "R" : "A" };
            if (command == "GIP") return new[] { "A" + selected.IP };
            if (command.StartsWith("SON")) selected.Owner = command.Substring(3);
            else if (command.StartsWith("SDN")) selected.Device = command.Substring(3);
            else if (command == "O") selected = null;
            else if (command != "SDCA20") return new string[0];
            return new[] { "A" };
        }
    }
}

// STAND-IN for the servo-motor instrument (a device, not rebuilt). It answers the instrument's
// side of the wire protocol (shared/device-protocol.md) on a UDP port bound to 127.0.0.1: every
// byte is echoed, a 0 outside a frame is a sync byte, each frame's checksum is checked and each
// request is answered from the stand-in's own memory (NVRAM, flash, PIC memory, servodriver
// registers). The FTDI stand-in's devices reach it too.
// Run: mono Instrument.exe [port] [Estensioni] [Protocollo]   (defaults 5000 60 8)
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Stubs
{
    public class Instrument : IDisposable
    {
        public byte Estensioni;
        public byte Protocollo;
        public readonly Dictionary<int, byte> Nvram = new Dictionary<int, byte>();
        /// <summary>
        /// Plain bytes as sent by the client; reads answer each byte XOR 0xB3.
        /// </summary>
        public readonly Dictionary<int, byte> Flash = new Dictionary<int, byte>();
        public readonly Dictionary<int, byte> PicMemory = new Dictionary<int, byte>();
        public readonly Dictionary<int, uint> Servo = new Dictionary<int, uint>();
        /// <summary>
        /// Every frame that passed its checksum, as received.
        /// </summary>
        public readonly List<byte[]> Frames = new List<byte[]>();

        private readonly UdpClient socket;
        private readonly Thread worker;
        private readonly List<byte> frame = new List<byte>();
        private int latched;
        private bool ready;

        public int Port { get { return ((IPEndPoint)socket.Client.LocalEndPoint).Port; } }

        public Instrument(int port, byte estensioni, byte protocollo)
        {
            Estensioni = estensioni;
            Protocollo = protocollo;
            socket = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
            worker = new Thread(Run) { IsBackground = true };
            worker.Start();
        }

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 5000;
            byte est = args.Length > 1 ? byte.Parse(args[1]) : (byte)60;
            byte prot = args.Length > 2 ? byte.Parse(args[2]) : (byte)8;
            using (Instrument device = new Instrument(port, est, prot))
            {
                Console.WriteLine("Instrument stand-in on 127.0.0.1:" + device.Port + ", Estensioni " + est + ", Protocollo " + prot);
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
                    byte[] data = socket.Receive(ref from);
                    foreach (byte b in data)
                    {
                        List<byte> answer = new List<byte> { b };
                        lock (this) Receive(b, answer);
                        socket.Send(answer.ToArray(), answer.Count, from);
                    }
                }
            }
            catch (ObjectDisposedException) { }
            catch (SocketException) { }
        }

        private static byte Checksum(IEnumerable<byte> bytes)
        {
            int cs = bytes.Sum(x => (int)x) & 0xFF;
            return (byte)(cs == 0 ? 1 : cs);
        }

        private void Receive(byte b, List<byte> answer)
        {
            if (frame.Count == 0 && b == 0) return;
            frame.Add(b);
            if (frame.Count < frame[0] + 1) return;
            byte[] f = frame.ToArray();
            frame.Clear();
            if (Checksum(f.Take(f.Length - 1)) != f[f.Length - 1]) return;
            Frames.Add(f);
            byte[] payload = Answer(f);
            if (payload == null) return;
            List<byte> reply = new List<byte> { (byte)(payload.Length + 1) };
            reply.AddRange(payload);
            reply.Add(Checksum(reply));
            answer.AddRange(reply);
        }

        private static byte Get(Dictionary<int, byte> memory, int address)
        {
            byte value;
            return memory.TryGetValue(address, out value) ? value : (byte)0;
        }

        /// <summary>
        /// The reply payload for a frame, or null for none.
        /// </summary>
        private byte[] Answer(byte[] f)
        {
            byte[] ack = { 1 };
            int length = f[0];
            int addr24 = f.Length > 4 ? f[2] | (f[3] << 8) | (f[4] << 16) : 0;
            switch (f[1])
            {
                case 1:
                    return new[] { Estensioni, Protocollo };
                case 13:
                    return new[] { (byte)(Get(Flash, addr24) ^ 0xB3) };
                case 14:
                    if (length == 6) Nvram[addr24] = f[5];
                    return ack;
                case 15:
                    if (length == 5) return new[] { Get(Nvram, addr24) };
                    Flash[addr24] = f[5];
                    return ack;
                case 16:
                    return ack;
                case 44:
                    if (f[2] == 1) return new[] { Get(PicMemory, f[3] | (f[4] << 8)) };
                    PicMemory[BitConverter.ToInt32(f, 3)] = f[8];
                    return ack;
                case 43:
                    return Servodriver(f);
                default:
                    return null;
            }
        }

        private byte[] Servodriver(byte[] f)
        {
            if (f[0] == 3 && f[2] == 0) return new[] { (byte)(ready ? 2 : 0) };
            if (f[0] == 3 && f[2] == 2)
            {
                uint value;
                Servo.TryGetValue(latched, out value);
                ready = false;
                byte[] payload = new byte[15];
                payload[4] = (byte)(value >> 24);
                payload[5] = (byte)(value >> 16);
                payload[6] = (byte)(value >> 8);
                payload[7] = (byte)value;
                return payload;
            }
            latched = (f[6] << 8) | f[7];
            if (f[0] == 15) Servo[latched] = ((uint)f[11] << 24) | ((uint)f[12] << 16) | ((uint)f[13] << 8) | f[14];
            ready = true;
            return new byte[] { 1 };
        }
    }
}

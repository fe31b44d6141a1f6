// STAND-IN for the FTDI D2XX driver wrapper (FTD2XX_NET.FTDI). The real one drives a USB
// controller through a native driver; this one has only the members GenericComm.UsbPort calls.
// Its devices come from the environment variable FTDI_STUB_DEVICES, "SERIAL:port[,SERIAL:port]":
// each device carries its bytes to and from the instrument stand-in on 127.0.0.1:port over UDP.
// Each device's EEPROM is kept in memory; after WriteFT232REEPROM it is listed and opened under
// its new serial number.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;

namespace FTD2XX_NET
{
    public class FTDI
    {
        /// <summary>
        /// FT_OK is 0 as in D2XX, but here FT_DEVICE_NOT_FOUND is 1 and FT_DEVICE_NOT_OPENED is 2.
        /// The D2XX driver numbers these two 2 and 3, and it has many more status codes.
        /// </summary>
        public enum FT_STATUS { FT_OK, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED }
        public enum FT_STOP_BITS { FT_STOP_BITS_1, FT_STOP_BITS_2 }
        public enum FT_PARITY { FT_PARITY_NONE, FT_PARITY_ODD, FT_PARITY_EVEN, FT_PARITY_MARK, FT_PARITY_SPACE }

        public class FT_DEVICE_INFO_NODE
        {
            public string SerialNumber;
        }

        public class FT232R_EEPROM_STRUCTURE
        {
            public ushort VendorID = 0x403;
            public ushort ProductID = 0x6001;
            public ushort MaxPower = 90;
            public bool SelfPowered;
            public bool RIsD2XX;
            public string Description = "";
            public string SerialNumber = "";
        }

        private class Device
        {
            public string FirstSerial;
            public int Port;
            public FT232R_EEPROM_STRUCTURE Eeprom = new FT232R_EEPROM_STRUCTURE();
        }

        private static readonly List<Device> devices = new List<Device>();
        public static string msgtext = "";

        public FT_STOP_BITS FT_Current_StopBits;
        public FT_PARITY FT_Current_Parity;
        public uint FT_Current_BaudRate;

        private Device open;
        private UdpClient socket;
        private IPEndPoint remote;
        private readonly Queue<byte> received = new Queue<byte>();
        private uint readTimeout = 1000;

        public bool IsOpen { get { return open != null; } }

        private static void LoadDevices()
        {
            string list = Environment.GetEnvironmentVariable("FTDI_STUB_DEVICES") ?? "";
            lock (devices)
            {
                foreach (string item in list.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    string[] parts = item.Trim().Split(':');
                    if (parts.Length != 2 || devices.Exists(d => d.FirstSerial == parts[0])) continue;
                    Device dev = new Device { FirstSerial = parts[0], Port = int.Parse(parts[1]) };
                    dev.Eeprom.SerialNumber = parts[0];
                    devices.Add(dev);
                }
            }
        }

        private FT_STATUS Fail(FT_STATUS status, string text)
        {
            msgtext = text;
            return status;
        }

        /// <summary>
        /// The FTDI class's Rescan makes the driver re-enumerate the USB bus. This one only
        /// re-reads FTDI_STUB_DEVICES and adds entries with a new first serial, so no device is
        /// ever removed.
        /// </summary>
        public FT_STATUS Rescan()
        {
            LoadDevices();
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS GetDeviceList(FT_DEVICE_INFO_NODE[] list)
        {
            LoadDevices();
            lock (devices)
            {
                for (int i = 0; i < devices.Count && i < list.Length; i++)
                    list[i] = new FT_DEVICE_INFO_NODE { SerialNumber = devices[i].Eeprom.SerialNumber };
            }
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS OpenBySerialNumber(string serial)
        {
            LoadDevices();
            Device dev;
            lock (devices) dev = devices.Find(d => d.Eeprom.SerialNumber == serial);
            if (dev == null) return Fail(FT_STATUS.FT_DEVICE_NOT_FOUND, "USB device " + serial + " not found");
            if (socket != null) socket.Close();
            socket = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            remote = new IPEndPoint(IPAddress.Loopback, dev.Port);
            received.Clear();
            open = dev;
            return FT_STATUS.FT_OK;
        }

        /// <summary>
        /// The write timeout is ignored here, whereas the FTDI class passes both timeouts to the
        /// driver. Write never waits or times out.
        /// </summary>
        public FT_STATUS SetTimeouts(uint read, uint write)
        {
            if (open == null) return Fail(FT_STATUS.FT_DEVICE_NOT_OPENED, "USB device not open");
            readTimeout = read;
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS Close()
        {
            if (open == null) return Fail(FT_STATUS.FT_DEVICE_NOT_OPENED, "USB device not open");
            socket.Close();
            socket = null;
            open = null;
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS Write(byte[] buffer, int count, out uint written)
        {
            written = 0;
            if (open == null) return Fail(FT_STATUS.FT_DEVICE_NOT_OPENED, "USB device not open");
            written = (uint)socket.Send(buffer, count, remote);
            return FT_STATUS.FT_OK;
        }

        private void Drain()
        {
            IPEndPoint from = null;
            while (socket.Available > 0)
                foreach (byte b in socket.Receive(ref from)) received.Enqueue(b);
        }

        /// <summary>
        /// Returns FT_OK with fewer bytes than asked when the read timeout expires.
        /// </summary>
        public FT_STATUS Read(byte[] buffer, uint count, out uint read)
        {
            read = 0;
            if (open == null) return Fail(FT_STATUS.FT_DEVICE_NOT_OPENED, "USB device not open");
            Stopwatch timer = Stopwatch.StartNew();
            while (read < count)
            {
                Drain();
                if (received.Count > 0) buffer[read++] = received.Dequeue();
                else if (timer.ElapsedMilliseconds > readTimeout) break;
                else System.Threading.Thread.Sleep(1);
            }
            return FT_STATUS.FT_OK;
        }

        /// <summary>
        /// Mask 1 drops the received bytes; nothing is ever left to transmit.
        /// </summary>
        public FT_STATUS Purge(uint mask)
        {
            if (open == null) return Fail(FT_STATUS.FT_DEVICE_NOT_OPENED, "USB device not open");
            if ((mask & 1) != 0)
            {
                Drain();
                received.Clear();
            }
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS ReadFT232REEPROM(FT232R_EEPROM_STRUCTURE eeprom)
        {
            if (open == null) return Fail(FT_STATUS.FT_DEVICE_NOT_OPENED, "USB device not open");
            Copy(open.Eeprom, eeprom);
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS WriteFT232REEPROM(FT232R_EEPROM_STRUCTURE eeprom)
        {
            if (open == null) return Fail(FT_STATUS.FT_DEVICE_NOT_OPENED, "USB device not open");
            Copy(eeprom, open.Eeprom);
            return FT_STATUS.FT_OK;
        }

        private static void Copy(FT232R_EEPROM_STRUCTURE from, FT232R_EEPROM_STRUCTURE to)
        {
            to.VendorID = from.VendorID;
            to.ProductID = from.ProductID;
            to.MaxPower = from.MaxPower;
            to.SelfPowered = from.SelfPowered;
            to.RIsD2XX = from.RIsD2XX;
            to.Description = from.Description;
            to.SerialNumber = from.SerialNumber;
        }
    }
}

/*
 * Exercises the comm library against Instrument objects on loopback UDP. They are reached directly
 * over IP, and over USB through serials that UsbDevice registers in FTDI_STUB_DEVICES. Parallel
 * runs are off for the assembly because that variable belongs to the whole process and each test
 * that calls UsbDevice appends to it.
 */
using System;
using System.IO.Ports;
using System.Linq;
using System.Net;
using System.Reflection;
using CommLibrary;
using Stubs;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class CommTests
{
    /// <summary>
    /// Points a new FTDI stand-in device at the instrument stand-in and returns its serial.
    /// </summary>
    internal static string UsbDevice(Instrument device, string prefix)
    {
        // For prefix "Client_" and port 5001 this appends ",Client_5001:5001"; on a first entry
        // the leading comma gives an empty item, which the FTDI list reader drops.
        string serial = prefix + device.Port;
        string list = Environment.GetEnvironmentVariable("FTDI_STUB_DEVICES");
        Environment.SetEnvironmentVariable("FTDI_STUB_DEVICES", list + "," + serial + ":" + device.Port);
        return serial;
    }

    [Fact]
    public void ReadsProtocolOverIPAndUSB()
    {
        // Port 0 lets the system pick a free port. The two devices report different numbers, so
        // each assert shows which one answered.
        using (Instrument first = new Instrument(0, 60, 8))
        using (Instrument second = new Instrument(0, 21, 3))
        {
            var client = new ClassLibrary2.VELNOVIOVisual();
            client.OpenPort("IP:127.0.0.1:" + first.Port);
            client.ReadProtocol();
            Assert.Equal(60, client.Extension);
            Assert.Equal(8, client.Protocol);
            client.ClosePort();

            client = new ClassLibrary2.VELNOVIOVisual();
            client.OpenPort("USB:" + UsbDevice(second, "Client_"));
            client.ReadProtocol();
            Assert.Equal(21, client.Extension);
            Assert.Equal(3, client.Protocol);
            client.ClosePort();

            // A descriptor with neither prefix; Assert.Throws wants exactly Exception, not a
            // subclass.
            Assert.Throws<Exception>(() => new ClassLibrary2.VELNOVIOVisual().OpenPort("XYZW"));
            // A finalizer that throws ends the process: on a closed and a never opened client.
            var finalize = typeof(ClassLibrary2.VELNOVIOVisual).GetMethod("Finalize", BindingFlags.NonPublic | BindingFlags.Instance);
            // Invoke wraps anything the finalizer throws in TargetInvocationException, so either
            // call throwing fails the test.
            finalize.Invoke(client, null);
            finalize.Invoke(new ClassLibrary2.VELNOVIOVisual(), null);
        }
    }

    /// <summary>
    /// Sends the protocol request byte by byte, each echoed, and reads the reply.
    /// </summary>
    private static void Exchange(GenericComm comm, Instrument device)
    {
        // Length 3, command 1, a 0, then checksum 3 + 1 + 0 = 4. For Estensioni 60 and Protocollo
        // 8 the expected reply is 3, 60, 8, 71.
        byte[] frame = { 3, 1, 0, 4 };
        foreach (byte b in frame)
        {
            comm.WriteByte(b);
            Assert.Equal(b, comm.ReadByte());
        }
        byte[] reply = new byte[4];
        comm.ReadBytes(reply, 4);
        Assert.Equal(new byte[] { 3, device.Estensioni, device.Protocollo, (byte)(3 + device.Estensioni + device.Protocollo) }, reply);
        // The frame goes out in one write and its echoes and reply are left unread; the pause lets
        // them arrive before they are discarded. A 0 outside a frame is only echoed, so reading
        // back 0 shows that the buffer was emptied.
        comm.WriteBytes(frame, 4);
        System.Threading.Thread.Sleep(100);
        comm.DiscardInBuffer();
        comm.WriteByte(0);
        Assert.Equal(0, comm.ReadByte());
    }

    [Fact]
    public void GenericCommExchangesBytesOverUDPAndUSB()
    {
        using (Instrument device = new Instrument(0, 60, 8))
        {
            GenericComm comm = new GenericComm();
            Assert.False(comm.IsOpen);
            comm.ReadTimeout = 500;
            comm.Connect(IPAddress.Loopback, device.Port);
            Assert.True(comm.IsOpen);
            Exchange(comm, device);
            comm.Close();
            Assert.False(comm.IsOpen);

            comm.OpenUSB(UsbDevice(device, "Comm_"), 115200u, 8, StopBits.One, Parity.None);
            Assert.True(comm.IsOpen);
            Exchange(comm, device);
            comm.Close();
            Assert.False(comm.IsOpen);
            Assert.Equal("Port Type not supported", Assert.Throws<Exception>(() => comm.Close()).Message);
        }
    }

    [Fact]
    public void UsbPortListsDevicesAndReprogramsTheEEPROM()
    {
        using (Instrument device = new Instrument(0, 60, 8))
        {
            // Both serials lead to the same device.
            string one = UsbDevice(device, "ListA_"), two = UsbDevice(device, "ListB_");
            Assert.True(GenericComm.UsbPort.Scan());
            Assert.Contains(one, GenericComm.UsbPort.Devices);
            Assert.Contains(two, GenericComm.UsbPort.Devices);

            var port = new GenericComm.UsbPort();
            port.Open(two);
            // After the serial is rewritten and the list rescanned, the new serial replaces
            // ListB's while ListA's stays. ListB's entry is not added back because the FTDI list
            // reader skips entries whose first serial it already holds.
            port.Program_EEPROM("MR300042", "Instrument 42", true);
            port.Close();
            GenericComm.UsbPort.Rescan();
            Assert.True(GenericComm.UsbPort.Scan());
            Assert.Contains("MR300042", GenericComm.UsbPort.Devices);
            Assert.DoesNotContain(two, GenericComm.UsbPort.Devices);
            Assert.Contains(one, GenericComm.UsbPort.Devices);
        }
    }
}

/*
 * GenericComm exposes one read/write/close interface over three transports: a System.IO.Ports
 * serial port, an FTDI USB converter (UsbPort) and a UDP socket. The open method called last picks
 * the transport and stores it in TipoComm, and every I/O method switches on that value, throwing
 * when nothing is open. ReadTimeout has to be set before opening, because each open method copies
 * it into the port once. All UsbPort instances share one static FTDI object, and Scan fills a
 * static list of device serial numbers. TibboPort runs a timer-driven state machine: it broadcasts
 * ASCII commands over UDP to port 65535, reads one reply datagram per tick, and reports what it
 * learns through events that carry the nested EventArgs classes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO.Ports;
using FTD2XX_NET;
using System.Net.NetworkInformation;
using System.Net;
using System.Net.Sockets;
using System.Timers;
using System.Diagnostics;






namespace CommLibrary
{
    ///<summary>
    ///Class for supporting serial (RS232, USB, ETHERNET) ports
    ///</summary>
    public class GenericComm
    {
        /// <summary>
        /// Used only while TipoComm is tipoRS. Each open method replaces only the field for its own
        /// transport, so the objects of other transports stay as they were.
        /// </summary>
        private SerialPort Comm1;
        private UsbPort USB;
        private SocketUDP.SocketUDP Socket1=null;
        /// <summary>
        /// tipoNONE is the first member, so it is the default of TipoComm. Before any open, and
        /// after Close, IsOpen is false and the other I/O methods throw.
        /// </summary>
        private enum tipoporta { tipoNONE, tipoRS, tipoUSB, tipoETH, };
        private tipoporta TipoComm;
        /// <summary>
        /// Milliseconds, with a default of 0. It is read only inside Open and OpenUSB, so a change
        /// after opening does not reach the port that is already open. Connect does not use it at
        /// all.
        /// </summary>
        private int _ReadTimeout;
        /// <summary>
        /// Open serial port (RS232)
        /// </summary>
        /// <param name="PortName"> Name of the RS232 port </param>
        /// <param name="BaudRate"> Baud rate </param>
        /// <param name="DataBits"> Data bits </param>
        /// <param name="StopBits"> Stop bits </param>
        /// <param name="Parity">Parity </param>
        public void Open(string PortName, int BaudRate, int DataBits = 8, StopBits StopBits = System.IO.Ports.StopBits.One, Parity Parity = System.IO.Ports.Parity.None)
        {
            // TipoComm is set before Comm1.Open runs. If Open throws, later calls still go to
            // Comm1, and IsOpen then reports Comm1.IsOpen.
            TipoComm = tipoporta.tipoRS;
            Comm1 = new SerialPort();
            // RTS is held asserted while the port is open.
            Comm1.RtsEnable = true;
            Comm1.PortName = PortName;
            Comm1.BaudRate = BaudRate;
            Comm1.DataBits = DataBits;
            Comm1.StopBits = StopBits;
            Comm1.Parity = Parity;
            // The value is copied as it stands, zero included, unlike OpenUSB, which copies only
            // positive values.
            Comm1.ReadTimeout = _ReadTimeout;
            Comm1.Open();
            
        }
        /// <summary>
        /// Open USB port
        /// </summary>
        /// <param name="SerialNumber"> Serial number of the USB device </param>
        /// <param name="BaudRate"> Baud Rate </param>
        /// <param name="DataBits"> Data Bits</param>
        /// <param name="StopBits"> Stop Bits </param>
        /// <param name="Parity"> Parity </param>
        public void OpenUSB(string SerialNumber, uint BaudRate, int DataBits = 8, StopBits StopBits = System.IO.Ports.StopBits.One, Parity Parity = System.IO.Ports.Parity.None)
        {
            TipoComm = tipoporta.tipoUSB;
            // Every call creates a new UsbPort object, but the FTDI handle behind it is static, so
            // it is the same device handle for every instance.
            USB = new UsbPort();
            USB.RtsEnable = true;
            USB.BaudRate = BaudRate;
            USB.DataBits = DataBits;
            USB.StopBits = StopBits;
            USB.Parity = Parity;
            // Zero or a negative value keeps UsbPort's default of 1000 ms. For example,
            // ReadTimeout = 500 reaches the FTDI SetTimeouts call as a 500 ms read timeout.
            if (_ReadTimeout > 0) USB.ReadTimeout = (uint)_ReadTimeout;
            USB.Open(SerialNumber);
        }
        ///<summary>
        ///Open ethernet port
        ///</summary>
        ///<param name="IP">IP-adress </param>
        ///<param name="Port"> Port Number </param>
        public void Connect(IPAddress IP, int Port)
        {
            TipoComm = tipoporta.tipoETH;
            // The socket keeps its own read timeout of 1000 ms. GenericComm.ReadTimeout is not
            // passed on to it.
            Socket1 = new SocketUDP.SocketUDP();
            Socket1.Connect(IP,Port);
        }

        /// <summary>
        /// Close currentlt open port
        /// </summary>
        public void Close()
        {
            // The default branch throws when no port is open. A second Close in a row therefore
            // throws, because the line after the switch has already reset TipoComm.
            switch (TipoComm)
            {
                case tipoporta.tipoRS:
                    Comm1.Close();
                    break;
                case tipoporta.tipoUSB:
                    USB.Close();
                    break;
                case tipoporta.tipoETH:
                    Socket1.Close();
                    break;
                default:
                    throw new Exception("Port Type not supported");
            }
            // The reset runs only after the transport's own Close returns. If that Close throws,
            // TipoComm still names the transport.
            TipoComm = tipoporta.tipoNONE;
        }
        /// <summary>
        /// return true if port is open
        /// </summary>
        public bool IsOpen
        {
            get
            {
                // Unlike the I/O methods, this never throws for tipoNONE; it returns false.
                switch (TipoComm)
                {
                    case tipoporta.tipoRS:
                        return Comm1.IsOpen;
                    case tipoporta.tipoUSB:
                        return USB.IsOpen;
                    case tipoporta.tipoETH:
                        return Socket1.IsOpen;
                    default:
                        return false;
                }
            }
        }
        /// <summary>
        /// Read Byte
        /// </summary>
        public byte ReadByte()
        {
            // A serial timeout surfaces as SerialPort's TimeoutException. The USB and UDP paths
            // throw their own exceptions when no byte arrives in time.
            switch (TipoComm)
            {
                case tipoporta.tipoRS:
                    return (byte)Comm1.ReadByte();
                case tipoporta.tipoUSB:
                    return USB.ReadByte();
                case tipoporta.tipoETH:
                    return Socket1.ReadByte();
                default:
                    throw new Exception("ReadByte in CommLib Exception");
            }
        }
        /// <summary>
        /// Milliseconds. It takes effect only on the next Open or OpenUSB call.
        /// </summary>
        public int ReadTimeout
        {
            get { return _ReadTimeout; }
            set { _ReadTimeout = value; }
        }
        /// <summary>
        /// Read a number "count" of bytes
        /// </summary>
        public void ReadBytes(byte[] buffer, int count)
        {
            // On every transport the method either fills buffer[0..count) or throws. USB throws
            // when fewer than count bytes arrive, and UDP throws TimeoutException once its timeout
            // passes.
            switch (TipoComm)
            {
                case tipoporta.tipoRS:
                    // SerialPort.Read may return fewer than count bytes, so it is called until
                    // the buffer is full; a timeout throws, as on the other lines.
                    for (int letti = 0; letti < count; ) letti += Comm1.Read(buffer, letti, count - letti);
                    break;
                case tipoporta.tipoUSB:
                    USB.ReadBytes(buffer, count);
                    break;
                case tipoporta.tipoETH:
                    Socket1.ReadBytes(buffer, count);
                    break;
                default:
                    throw new Exception("Port Type not supported");
            }
        }
        /// <summary>
        /// Write a byte
        /// </summary>
        public void WriteByte(byte dato)
        {
            // The byte is wrapped in a one-element array so that all three transports can use
            // their buffer-based write calls.
            byte[] buffer = new byte[] { dato };
            switch (TipoComm)
            {
                case tipoporta.tipoRS:
                    Comm1.Write(buffer,0,1);
                    break;
                case tipoporta.tipoUSB:
                    USB.Write(buffer,1);
                    break;
                case tipoporta.tipoETH:
                    Socket1.Send(buffer,1);
                    break;
                default:
                    throw new Exception("Port Type not supported");
            }
        }
        /// <summary>
        /// Writes the first count bytes starting at index 0. Over Ethernet they go out as one
        /// datagram to the endpoint given to Connect.
        /// </summary>
        public void WriteBytes(byte[] buffer, int count)
        {
            switch (TipoComm)
            {
                case tipoporta.tipoRS:
                    Comm1.Write(buffer, 0,count);
                    break;
                case tipoporta.tipoUSB:
                    USB.Write(buffer, count);
                    break;
                case tipoporta.tipoETH:
                    Socket1.Send(buffer, count);
                    break;
                default:
                    throw new Exception("Port Type not supported");
            }
        }
        /// <summary>
        /// Remove all data from receiving buffer
        /// </summary>
        public void DiscardInBuffer()
        {
            // On the UDP transport this call blocks until no datagram has arrived for the socket's
            // whole read timeout, and it drops every datagram received meanwhile.
            switch (TipoComm)
            {
                case tipoporta.tipoRS:
                    Comm1.DiscardInBuffer();
                    break;
                case tipoporta.tipoUSB:
                    USB.DiscardInBuffer();
                    break;
                case tipoporta.tipoETH:
                    Socket1.DiscardInBuffer();
                break;
                default:
                    throw new Exception("Port Type not supported");
            }
        }
        /// <summary>
        /// Class for supporting UCB ports (FTDI USB converter)
        /// </summary>
        public class UsbPort
        {
            /// <summary>
            /// Static, so it is shared by every UsbPort. Open, Close, IsOpen and the read and write
            /// calls on any instance all act on this one handle.
            /// </summary>
            private static FTDI Ftdi;
            /// <summary>
            /// Open reads BaudRate, StopBits and Parity from these fields. They have to be set
            /// before Open is called.
            /// </summary>
            public uint BaudRate = 9600;
            public int DataBits = 8;
            public StopBits StopBits = System.IO.Ports.StopBits.One;
            public Parity Parity = System.IO.Ports.Parity.None;
            /// <summary>
            /// Holds the serial numbers from the last successful Scan. It stays an empty array
            /// until then, and a failed Scan leaves it unchanged.
            /// </summary>
            private static string[] listSN;
            public string Description = "";
            public string Manufaturer = "CYNEBEX";
            public string ManufaturerID = "MR";
            public bool RtsEnable = false;
            /// <summary>
            /// Runs once per type, before first use, so Devices never returns null.
            /// </summary>
            static UsbPort()
            {
                Ftdi = new FTDI();
                listSN = new string[0];
            }
            /// <summary>
            /// Nomi dei porti USB disponibili
            /// </summary>
            public static string[] Devices
            {
                // Returns the stored array itself, so its contents are those of the most recent
                // successful Scan.
                get { return listSN; }
            }
            /// <summary>
            /// Open USB port
            /// </summary>
            /// <param name="SerialNumber"> Serial Number of the USB device" </param>
            public void Open(string SerialNumber)
            {
                // Only One and Two are mapped. None and OnePointFive throw here, before any device
                // is opened.
                switch (StopBits)
                {
                    case System.IO.Ports.StopBits.One:
                        Ftdi.FT_Current_StopBits = FTDI.FT_STOP_BITS.FT_STOP_BITS_1;
                        break;
                    case System.IO.Ports.StopBits.Two:
                        Ftdi.FT_Current_StopBits = FTDI.FT_STOP_BITS.FT_STOP_BITS_2;
                        break;
                    default:
                        throw new Exception("Stop Bits number not supported");
                }
                // All five System.IO.Ports.Parity values are mapped. The default branch can only
                // be reached with an out-of-range cast value.
                switch (Parity)
                {
                    case System.IO.Ports.Parity.Even:
                        Ftdi.FT_Current_Parity = FTDI.FT_PARITY.FT_PARITY_EVEN;
                        break;
                    case System.IO.Ports.Parity.Mark:
                        Ftdi.FT_Current_Parity = FTDI.FT_PARITY.FT_PARITY_MARK;
                        break;
                    case System.IO.Ports.Parity.None:
                        Ftdi.FT_Current_Parity = FTDI.FT_PARITY.FT_PARITY_NONE;
                        break;
                    case System.IO.Ports.Parity.Odd:
                        Ftdi.FT_Current_Parity = FTDI.FT_PARITY.FT_PARITY_ODD;
                        break;
                    case System.IO.Ports.Parity.Space:
                        Ftdi.FT_Current_Parity = FTDI.FT_PARITY.FT_PARITY_SPACE;
                        break;
                    default:
                        throw new Exception("Parity mode not supported");
                }
                // The settings are stored on the shared FTDI object before OpenBySerialNumber, so
                // they are in place when the device opens.
                Ftdi.FT_Current_BaudRate = BaudRate;
                // A failed open throws with the text held in the static FTDI.msgtext.
                if (Ftdi.OpenBySerialNumber(SerialNumber) != FTDI.FT_STATUS.FT_OK)
                {
                    throw new Exception(FTDI.msgtext);
                }
                // The read timeout comes from the ReadTimeout field and the write timeout is fixed
                // at 1000 ms. If this call fails, the exception is thrown with the device already
                // open.
                if (Ftdi.SetTimeouts(ReadTimeout, 1000) != FTDI.FT_STATUS.FT_OK)
                {
                    throw new Exception(FTDI.msgtext);
                }
            }

            /// <summary>
            /// Milliseconds. It is passed to the driver only inside Open, so a change made after
            /// Open has no effect until the next Open.
            /// </summary>
            public uint ReadTimeout = 1000;
            /// <summary>
            ///  Close
            /// </summary>
            public void Close()
            {
                // A driver error is turned into an exception carrying FTDI.msgtext.
                if (Ftdi.Close() != FTDI.FT_STATUS.FT_OK)
                {
                    throw new Exception(FTDI.msgtext);
                }
            }
            /// <summary>
            ///  True if device is open
            /// </summary>
            public bool IsOpen
            {
                get { return Ftdi.IsOpen; }
            }
            /// <summary>
            /// Read a btye
            /// </summary>
            public byte ReadByte()
            {
                // Two kinds of failure are told apart: a status other than FT_OK throws with the
                // driver text, while an OK status with zero bytes read means the read timeout ran
                // out.
                byte[] buffer = new byte[1];
                uint ptrRead;
                if (Ftdi.Read(buffer, 1, out ptrRead) != FTDI.FT_STATUS.FT_OK)
                {
                    throw new Exception(FTDI.msgtext);
                }
                if (ptrRead != 1)
                {
                    throw new Exception("Usb Read Byte Time Out");
                }
                return buffer[0];

            }
            /// <summary>
            /// Read a "count" bytes
            /// </summary>
            public void ReadBytes(byte[] buffer, int count)
            {
                uint ptrRead;
                // One driver read of count bytes. For example, if count is 10 and only 7 bytes
                // arrive before the read timeout, the method throws. The 7 bytes stay in buffer
                // but are not reported.
                if (Ftdi.Read(buffer, (uint)count, out ptrRead) != FTDI.FT_STATUS.FT_OK)
                {
                    throw new Exception(FTDI.msgtext);
                }
                if (ptrRead != count)
                {
                    throw new Exception("Usb Read Bytes Time Out");
                }


            }
           
            /// <summary>
            /// Write bytes
            /// </summary>
            public void Write(byte[] buffer,int count)
            {
                uint ptrWrite;
                // As in ReadBytes, a short transfer with an OK status is reported as a timeout.
                if (Ftdi.Write(buffer, count, out ptrWrite) != FTDI.FT_STATUS.FT_OK)
                {
                    throw new Exception(FTDI.msgtext);
                }
                if (ptrWrite != count)
                {
                    throw new Exception("Usb Write Bytes Time Out");
                }


            }
            /// <summary>
            /// Remove all bytes from "In" buffer
            /// </summary>
            public void DiscardInBuffer()
            {

                if (Ftdi.Purge(1) != FTDI.FT_STATUS.FT_OK)
                {
                    throw new Exception(FTDI.msgtext);
                }


            }
            /// <summary>
            /// Rescan USB ports
            /// </summary>
            public static void Rescan()
            {
                // Static, and it acts on the shared handle. Call Scan afterwards to refresh
                // Devices.
                Ftdi.Rescan();
            }
            /// <summary>
            ///   Scan for USB devices
            /// </summary>
            public static bool Scan()
            {
                uint devcount;
                // Holds 127 entries. Scan uses the entries before the first null one.
                FTDI.FT_DEVICE_INFO_NODE[] temp = new FTDI.FT_DEVICE_INFO_NODE[127];
                bool ret = (Ftdi.GetDeviceList(temp) == FTDI.FT_STATUS.FT_OK);
                if (ret)
                {
                    // The loop stops at the first null entry. For example, if entries 0 to 2 are
                    // filled and entry 3 is null, devcount ends at 3. If no entry is null, it ends
                    // at 127.
                    for (devcount = 0; devcount < temp.Count(); devcount++)
                    {
                        if (temp[devcount] == null)
                        {
                            break;
                        }
                    }
                    // A new array replaces listSN, so arrays handed out earlier by Devices keep
                    // the old list.
                    listSN = new string[devcount];
                    for (devcount = 0; devcount < listSN.Count(); devcount++)
                        listSN[devcount] = temp[devcount].SerialNumber;

                }
                return ret;
            }
            /// <summary>
            /// Reprogram USB controller NVRAM
            /// </summary>
            /// <param name="serialNumber"> New Serial Number </param>
            /// <param name="description"> New Description </param>
            /// <param name="ForzaVendorID"> Force the default Vendor ID and Product ID</param>

            public void Program_EEPROM(string serialNumber, string description, bool ForzaVendorID)
            {

                // Reads the current EEPROM of the device on the shared handle, changes the fields
                // below, and writes the whole structure back. Fields that are not set here keep
                // the values read.
                FTDI.FT232R_EEPROM_STRUCTURE EepRom1 = new FTDI.FT232R_EEPROM_STRUCTURE();

                if (Ftdi.ReadFT232REEPROM(EepRom1) != FTDI.FT_STATUS.FT_OK) throw new Exception(FTDI.msgtext);
                // When ForzaVendorID is false, the vendor and product IDs read from the device are
                // written back unchanged.
                if (ForzaVendorID)
                {
                    EepRom1.VendorID = 0x403;
                    EepRom1.ProductID = 0x6001;
                }
                EepRom1.MaxPower = 10;
                EepRom1.SelfPowered = true;
                EepRom1.RIsD2XX = true;
                EepRom1.Description = description;
                EepRom1.SerialNumber = serialNumber;
                if (Ftdi.WriteFT232REEPROM(EepRom1) != FTDI.FT_STATUS.FT_OK) throw new Exception(FTDI.msgtext);

            }

        }

        /// <summary>
        /// Built by TibboPort from an echo reply: MAC is field 0, Owner is field 4 and Device is
        /// field 5 of the '/'-separated text.
        /// </summary>
        public class NewPortEventArgs
        {
            public string MAC { get; private set; }
            public string Owner { get; private set; }
            public string Device { get; private set; }

            public NewPortEventArgs(string IndirizzoMAC, string Prop, string Dev)
            {
                MAC = IndirizzoMAC;
                Owner = Prop;
                Device = Dev;
            }


        }
        /// <summary>
        /// IP is the text of a GIP reply after its leading status byte, passed on without parsing.
        /// </summary>
        public class NewIPEventArgs
        {
            public string MAC { get; private set; }
            public string IP { get; private set; }

            public NewIPEventArgs(string MACaddress, string IPaddress)
            {
                MAC = MACaddress;
                IP = IPaddress;
            }


        }
        /// <summary>
        /// Port is a string: field 1 of an echo reply, passed on without parsing.
        /// </summary>
        public class NewPortNumberEventArgs
        {
            public string MAC { get; private set; }
            public string Port { get; private set; }

            public NewPortNumberEventArgs(string MACaddress, string PortNumber)
            {
                MAC = MACaddress;
                Port = PortNumber;
            }




        }


        /// <summary>
        /// Carries the MAC of the device in use and a fixed message.
        /// </summary>
        public class NewErrorEventArgs
        {
            public string MAC { get; private set; }
            public string Descr { get; private set; }
            /// <summary>
            /// Holds the first byte of the rejected reply. For example, a reply that starts with
            /// 'B' gives a Code of 66.
            /// </summary>
            public int Code { get; private set; }

            public NewErrorEventArgs(string MACaddress, string Error, int ErrCode)
            {
                MAC = MACaddress;
                Descr = Error;
                Code = ErrCode;
            }

        }
        /// <summary>
        /// Class for supporting Ethernet Tibbo devices
        /// </summary>
        public class TibboPort
        {
            /// <summary>
            /// FaseElenco holds the step whose reply is awaited. Interroga builds the command for
            /// the current step, and Timer1_Tick decides the next step from the reply.
            /// </summary>
            private enum FaseComm { idle, ListStart, cmdY, cmdECHO, SelectDevice, cmdL, GetIp, GetPortNumber, cmdO, cmdA, cmdSON, SetDevice, SetBaudRate, cmdSSI, SetDeviceConfirm, SetRemoteConfig, cmdSDS };
            /// <summary>
            /// Request names the procedure that is running. Shared steps branch on it: cmdL, GetIp
            /// and cmdO each choose their next step by whether Request is List, GetIP or SetupIP.
            /// Close means no procedure, or one that should end.
            /// </summary>
            private enum TipoRichiesta { List, GetIP, SetupIP, Close }
            /// <summary>
            /// One UDP socket is used both to send and to receive. Each Start method calls Connect
            /// again, which creates a new UdpClient bound to any port.
            /// </summary>
            private SocketUDP.SocketUDP SocketTX = new SocketUDP.SocketUDP();
            /// <summary>
            /// Where every command is sent, on port 65535; the broadcast address unless set.
            /// </summary>
            public IPAddress BroadcastAddress { get; set; } = IPAddress.Broadcast;
            /// <summary>
            /// The idle step means no reply is awaited, so empty ticks do not count toward the
            /// timeout.
            /// </summary>
            private FaseComm FaseElenco = FaseComm.idle;
            private TipoRichiesta Request = TipoRichiesta.Close;
            /// <summary>
            /// A System.Timers.Timer, so Timer1_Tick and every event it raises run on a thread-pool
            /// thread, not on the caller's thread.
            /// </summary>
            private System.Timers.Timer Timer1 = new System.Timers.Timer();



            /// <summary>
            /// Event "new device detected"
            /// </summary>
            public event NewPortEventHandler NewPort;

            /// <summary>
            /// Event "i.p. address was read"
            /// </summary>
            public event NewIPEventHandler NewIP;

            /// <summary>
            /// Event "the IP port number was read"
            /// </summary>
            public event NewPortNumberEventHandler NewPortNumber;

            /// <summary>
            /// Raised only when a login (L) reply is not 'A'. The code passed with it is the first
            /// byte of that reply.
            /// </summary>
            public event NewErrorEventHandler WrongData;

            /// <summary>
            /// Event "command rejected"
            /// </summary>
            public event NewErrorEventHandler NewError;
            /// <summary>
            /// Raised by StopComm, so it fires after a timeout as well as after a successful
            /// sequence.
            /// </summary>
            public event EventHandler Completed;
            /// <summary>
            /// Raised by StartList before the first datagram is sent.
            /// </summary>
            public event EventHandler StartScanning;

            /// <summary>
            /// True if the comm is running
            /// </summary>
            public bool Running { get; private set; }
            /// <summary>
            /// MACs collected during the echo phase of a list scan. The list is cleared at
            /// ListStart, and Indice walks through it for the queries sent to each device.
            /// </summary>
            private List<string> ListaMAC;
            private string SelectedMAC;
            private string DeviceSetup;
            private string OwnerSetup;
            /// <summary>
            /// Counts ticks without a datagram. It is reset only by StartComm, InterrogaNextTibbo
            /// and each echo reply, so in the other steps it keeps adding up across the whole
            /// procedure.
            /// </summary>
            private int Attesa;
            /// <summary>
            /// Index into ListaMAC of the next device to query. A GIP reply advances it.
            /// </summary>
            private int Indice;

            /// <summary>
            /// Every Raise method checks for null first, so raising an event with no subscribers
            /// does nothing.
            /// </summary>
            protected virtual void RaiseNewDevice(string IndirizzoMAC, string Owner, string Device)
            {
                if (NewPort != null) NewPort(this, new NewPortEventArgs(IndirizzoMAC, Owner, Device));
            }
            protected virtual void RaiseStartScanning()
            {
                if (StartScanning != null) StartScanning(this, new EventArgs());
            }
            protected virtual void RaiseCompleted()
            {
                if (Completed != null) Completed(this, new EventArgs());
            }
            protected virtual void RaiseNewError(string MACaddress, string Error, int ErrCode)
            {
                if (NewError != null) NewError(this, new NewErrorEventArgs(MACaddress, Error, ErrCode));
            }
            protected virtual void RaiseWrongData(string MACaddress, string Error, int ErrCode)
            {
                if (WrongData != null) WrongData(this, new NewErrorEventArgs(MACaddress, Error, ErrCode));
            }
            protected virtual void RaiseNewIP(string MACaddress, string IPaddress)
            {
                if (NewIP != null) NewIP(this, new NewIPEventArgs(MACaddress, IPaddress));
            }
            protected virtual void RaiseNewPortNumber(string IndirizzoMAC, string Port)
            {
                if (NewPortNumber != null) NewPortNumber(this, new NewPortNumberEventArgs(IndirizzoMAC, Port));
            }
            /// <summary>
            ///   Constructor
            /// </summary>
            public TibboPort()
            {
                ListaMAC = new List<string>();
                // The handler is attached once here. Each Start method only restarts the timer.
                Timer1.Elapsed += Timer1_Tick;

            }
            /// <summary>
            ///  Start the scan for Tibbo devices
            /// </summary>
            public void StartList()
            {
                RaiseStartScanning();
                // All commands go to BroadcastAddress on port 65535; devices are addressed by MAC
                // in the payload, not by IP.
                SocketTX.Connect(BroadcastAddress, 65535);
                // StartComm then sends "X", which sets the step to cmdY. Interroga's recursive
                // call sends "Y" and leaves the step at cmdECHO to collect replies.
                Request = TipoRichiesta.List;
                FaseElenco = FaseComm.ListStart;
                StartComm();
            }
            /// <summary>
            /// Stop the scan
            /// </summary>
            public void StopList()
            {
                // Only Request changes. A list run in progress ends on its next logout reply,
                // because cmdO goes on to the next device only while Request is List.
                if (Running) Request = TipoRichiesta.Close;
            }
            /// <summary>
            /// Start the procedure to read the IP-address of a device
            /// </summary>
            /// <param name="IndirizzoMAC"> MAC address of the device</param>
            public void StartReadIP(string IndirizzoMAC)
            {
                SocketTX.Connect(BroadcastAddress, 65535);
                Request = TipoRichiesta.GetIP;
                // The sequence is W+MAC, then L, then GIP (raising NewIP), then O, and then it
                // stops.
                FaseElenco = FaseComm.SelectDevice;
                StartComm(IndirizzoMAC);
            }
            /// <summary>
            /// Write a new IP-address, owner and device name in the port
            /// </summary>
            /// <param name="IndirizzoMAC">MAC Address of the device</param>
            /// <param name="IndirizzoIP">IP Address to be set</param>
            /// <param name="Owner">Owner of the device</param>
            /// <param name="Device">Device Name</param>
            public void StartSetupPort(string IndirizzoMAC, string IndirizzoIP, string Owner, string Device)
            {
                // Owner and device name are kept in fields because the steps that send them run
                // later, inside Timer1_Tick.
                SelectedMAC = IndirizzoMAC;
                OwnerSetup = Owner;
                DeviceSetup = Device;
                SocketTX.Connect(BroadcastAddress, 65535);
                Request = TipoRichiesta.SetupIP;
                FaseElenco = FaseComm.cmdA;
                // The sequence starts with A followed by the MAC, "//" and the address. After that
                // come W+MAC, L, SON+owner, SDN+device, SDCA20 and O.
                StartComm(IndirizzoMAC + "//" + IndirizzoIP);
            }
            /// <summary>
            ///   True if the search for ethernet devices is running
            /// </summary>
            public bool Scanning { get { return (Request == TipoRichiesta.List); } }
            /// <summary>
            /// Runs once every 400 ms. AutoReset is false, so the timer restarts only at the end of
            /// the handler, and only while Running is true. Each tick handles at most one reply
            /// datagram.
            /// </summary>
            void Timer1_Tick(object sender, ElapsedEventArgs e)
            {
                Timer1.Stop();
                byte[] ByteArray = new byte[100];
                // A 1 ms read timeout makes the tick a short poll rather than a long wait.
                SocketTX.ReadTimeout = 1;
                try
                {
                    IPEndPoint mittente = new IPEndPoint(IPAddress.Any, 65535);
                    // ByteArray is replaced by the received datagram, or by an empty array when
                    // none arrives. The count argument is not used, and any exception is
                    // swallowed.
                    SocketTX.ReadBytes(ref ByteArray, 1, ref mittente);
                }
                catch (Exception)
                {
                }

                // A datagram moves the current step forward. No datagram counts toward a timeout
                // instead.
                if (ByteArray.Count() > 0)
                {
                    Debug.Print("Risposta a " + FaseElenco.ToString());
                    switch (FaseElenco)
                    {
                        // Replies starting with 'A' and with 'B' are handled the same way. The
                        // text after the first byte is split on '/', and at least six fields are
                        // needed. For example, "Am/p/x/y/o/d" gives MAC "m", port "p", owner "o"
                        // and device "d".
                        case FaseComm.cmdECHO:
                            if (ByteArray[0] == Convert.ToByte('A'))
                            {
                                string Risposta = Encoding.ASCII.GetString(ByteArray, 1, ByteArray.Count() - 1);
                                string[] Campi = Risposta.Split('/');
                                if (Campi.Length > 5)
                                {
                                    ListaMAC.Add(Campi[0]);
                                    RaiseNewDevice(Campi[0], Campi[4], Campi[5]);
                                    RaiseNewPortNumber(Campi[0], Campi[1]);
                                }
                            }

                            if (ByteArray[0] == Convert.ToByte('B'))
                            {
                                string Risposta = Encoding.ASCII.GetString(ByteArray, 1, ByteArray.Count() - 1);
                                string[] Campi = Risposta.Split('/');
                                if (Campi.Length > 5)
                                {
                                    ListaMAC.Add(Campi[0]);
                                    RaiseNewDevice(Campi[0], Campi[4], Campi[5]);
                                    RaiseNewPortNumber(Campi[0], Campi[1]);
                                }
                            }

                            // Every echo reply restarts the silence count, so the echo phase ends
                            // only after a quiet period with no replies.
                            Attesa = 0;
                            Indice = 0;
                            break;
                        case FaseComm.SelectDevice:
                            // Only an 'A' reply moves on to login. Any other reply is ignored, and
                            // the step keeps waiting until the timeout stops the run.
                            if (ByteArray[0] == Convert.ToByte('A'))
                            {
                                FaseElenco = FaseComm.cmdL;
                                Interroga();
                            }
                            break;
                        case FaseComm.cmdL:
                            if (ByteArray[0] == Convert.ToByte('A'))
                            {
                                // In setup the owner is sent straight after login. Otherwise the
                                // address is requested.
                                if (Request == TipoRichiesta.SetupIP)
                                {

                                    FaseElenco = FaseComm.cmdSON;
                                    Interroga(OwnerSetup);

                                }
                                else
                                {
                                    FaseElenco = FaseComm.GetIp;
                                    Interroga();

                                }

                            }
                            else
                            {
                                // A rejected login leaves the step unchanged, so the run then ends
                                // through the timeout.
                                RaiseWrongData(SelectedMAC, "Login rejected.", ByteArray[0]);
                            }
                            break;
                        case FaseComm.GetIp:
                            if (ByteArray[0] == Convert.ToByte('A'))
                            {
                                if (Request == TipoRichiesta.SetupIP)
                                {
                                    FaseElenco = FaseComm.cmdSON;
                                }
                                else
                                {
                                    // The IP text is everything after the status byte, passed on
                                    // as it stands.
                                    string Risposta = Encoding.ASCII.GetString(ByteArray, 1, ByteArray.Count() - 1);
                                    RaiseNewIP(SelectedMAC, Risposta);
                                    // Indice is advanced here, so the InterrogaNextTibbo call
                                    // after logout picks the next MAC.
                                    Indice++;
                                    FaseElenco = FaseComm.cmdO;
                                    Interroga();
                                }

                            }
                            else
                            {
                                RaiseNewError(SelectedMAC, "Get IP-address rejected.", ByteArray[0]);
                            }
                            break;
                        case FaseComm.GetPortNumber:
                            if (ByteArray[0] == Convert.ToByte('A'))
                            {
                                if (Request == TipoRichiesta.SetupIP)
                                {
                                }
                                else
                                {
                                    string Risposta = Encoding.ASCII.GetString(ByteArray, 1, ByteArray.Count() - 1);

                                    RaiseNewPortNumber(SelectedMAC, Risposta);
                                    Indice++;
                                    FaseElenco = FaseComm.cmdO;
                                    Interroga();
                                }
                            }
                            else
                            {
                                RaiseNewError(SelectedMAC, "Get port number rejected.", ByteArray[0]);
                            }
                            break;
                        case FaseComm.cmdO:

                            if (ByteArray[0] == Convert.ToByte('A'))
                            {
                                // During a list run a successful logout moves on to the next
                                // collected MAC. Any other request ends the run here.
                                if (Request == TipoRichiesta.List)
                                {
                                    InterrogaNextTibbo();
                                }
                                else StopComm();
                            }
                            else
                            {
                                RaiseNewError(SelectedMAC, "Logout rejected.", ByteArray[0]);
                            }
                            break;
                        case FaseComm.cmdA:

                            if (ByteArray[0] == Convert.ToByte('A'))
                            {

                                // After the address is accepted, setup logs into the same device:
                                // SelectDevice sends W with SelectedMAC.
                                if (Request == TipoRichiesta.SetupIP)
                                {

                                    FaseElenco = FaseComm.SelectDevice;
                                    Interroga(SelectedMAC);
                                }
                                else StopComm();
                            }
                            else
                            {
                                RaiseNewError(SelectedMAC, "Set IP rejected.", ByteArray[0]);
                            }
                            break;
                        case FaseComm.cmdSON:

                            if (ByteArray[0] == Convert.ToByte('A'))
                            {

                                if (Request == TipoRichiesta.SetupIP)
                                {

                                    // The device name follows an accepted owner name.
                                    FaseElenco = FaseComm.SetDevice;
                                    Interroga(DeviceSetup);
                                }
                                else StopComm();
                            }
                            else
                            {
                                RaiseNewError(SelectedMAC, "Set IP rejected.", ByteArray[0]);
                            }
                            break;

                        case FaseComm.SetDevice:

                            if (ByteArray[0] == Convert.ToByte('A'))
                            {

                                if (Request == TipoRichiesta.SetupIP)
                                {

                                    // The confirm step sends "SDCA" followed by the fixed option
                                    // "20".
                                    FaseElenco = FaseComm.SetDeviceConfirm;
                                    Interroga("20");
                                }
                                else StopComm();
                            }
                            else
                            {
                                RaiseNewError(SelectedMAC, "Set IP rejected.", ByteArray[0]);
                            }
                            break;


                        case FaseComm.SetDeviceConfirm:

                            if (ByteArray[0] == Convert.ToByte('A'))
                            {

                                if (Request == TipoRichiesta.SetupIP)
                                {

                                    // Setup ends with a logout, and the cmdO branch then calls
                                    // StopComm because Request is not List.
                                    FaseElenco = FaseComm.cmdO;
                                    Interroga();
                                }
                                else StopComm();
                            }
                            else
                            {
                                RaiseNewError(SelectedMAC, "Set IP rejected.", ByteArray[0]);
                            }
                            break;


                        default:
                            break;

                    }
                }
                else if (FaseElenco != FaseComm.idle)
                {
                    // With the 400 ms interval, the echo phase ends after 3 empty ticks (more than
                    // 1000/400 = 2.5). Every other step stops after 8 (more than 3000/400 = 7.5).
                    Attesa++;
                    if (this.FaseElenco == FaseComm.cmdECHO)
                    {
                        if (Attesa > 1000 / Timer1.Interval)
                        {
                            Indice = 0;
                            // Per-device queries start from the first collected MAC. If no device
                            // answered, InterrogaNextTibbo stops the run at once.
                            InterrogaNextTibbo();
                        }
                    }
                    else
                    {
                        if (Attesa > 3000 / Timer1.Interval)
                        {

                            // The run stops after a timeout without raising an error event. Only
                            // Completed is raised.
                            StopComm();
                        }
                    }
                }
                // A StopComm call during this tick clears Running, so the timer stays stopped.
                if (Running) Timer1.Start();
            }
            /// <summary>
            /// Start a generic comm
            /// </summary>
            /// <param name="Opzione"></param>
            private void StartComm(string Opzione = "")
            {
                // Running is set before the first send so that Timer1_Tick keeps restarting the
                // timer. The first command is sent before the timer starts.
                Running = true;
                Interroga(Opzione);
                Attesa = 0;
                Timer1.Interval = 400;
                Timer1.AutoReset = false;
                Timer1.Start();
            }
            /// <summary>
            /// Builds the ASCII command for the current step, made of a fixed prefix followed by
            /// Opzione. Only ListStart and cmdY change FaseElenco themselves; for every other step
            /// the caller sets FaseElenco before calling.
            /// </summary>
            private void Interroga(string Opzione = "")
            {
                byte[] BufferTx = new byte[0];
                Debug.Print("Invio " + FaseElenco.ToString() + Opzione);
                switch (FaseElenco)
                {
                    case FaseComm.ListStart:
                        BufferTx = Encoding.ASCII.GetBytes("X");
                        // Results of an earlier scan are dropped when a new list run starts.
                        ListaMAC.Clear();
                        FaseElenco = FaseComm.cmdY;
                        break;

                    case FaseComm.cmdY:
                        BufferTx = Encoding.ASCII.GetBytes("Y");
                        FaseElenco = FaseComm.cmdECHO;
                        break;

                    case FaseComm.SelectDevice:
                        // SelectedMAC is recorded here, and later steps use it for the MAC in
                        // their events.
                        SelectedMAC = Opzione;
                        BufferTx = Encoding.ASCII.GetBytes("W" + SelectedMAC);
                        break;


                    case FaseComm.cmdL:
                        BufferTx = Encoding.ASCII.GetBytes("L");
                        break;
                    case FaseComm.GetIp:
                        BufferTx = Encoding.ASCII.GetBytes("GIP");


                        break;

                    case FaseComm.GetPortNumber:
                        BufferTx = Encoding.ASCII.GetBytes("GPN");
                        break;

                    case FaseComm.cmdO:
                        BufferTx = Encoding.ASCII.GetBytes("O");
                        break;


                    case FaseComm.cmdA:
                        BufferTx = Encoding.ASCII.GetBytes("A" + Opzione);
                        break;

                    case FaseComm.cmdSON:
                        BufferTx = Encoding.ASCII.GetBytes("SON" + Opzione);
                        break;
                    case FaseComm.SetDevice:
                        BufferTx = Encoding.ASCII.GetBytes("SDN" + Opzione);
                        break;
                    case FaseComm.SetBaudRate:
                        BufferTx = Encoding.ASCII.GetBytes("SBR" + Opzione);
                        break;
                    case FaseComm.cmdSSI:
                        BufferTx = Encoding.ASCII.GetBytes("SSI" + Opzione);
                        break;
                    case FaseComm.SetDeviceConfirm:
                        BufferTx = Encoding.ASCII.GetBytes("SDCA" + Opzione);
                        break;
                    case FaseComm.cmdSDS:
                        BufferTx = Encoding.ASCII.GetBytes("SDS" + Opzione);
                        break;


                    default:
                        break;


                }
                try
                {
                    // Every datagram is addressed explicitly to BroadcastAddress:65535. Send
                    // errors are swallowed, so a failed send appears as a missing reply and ends
                    // in the timeout.
                    SocketTX.Send(BufferTx, BufferTx.Count(), new IPEndPoint(BroadcastAddress, 65535));
                }
                catch (Exception)
                {
                }

                // After ListStart the step is cmdY, so "Y" follows "X" at once. That call leaves
                // the step at cmdECHO, which ends the recursion.
                if (FaseElenco == FaseComm.cmdY)
                {
                    Interroga();
                }

            }
            /// <summary>
            /// Selects ListaMAC[Indice] and resets the silence count. Once Indice has passed the
            /// end of the list, it stops the run and returns false.
            /// </summary>
            private bool InterrogaNextTibbo()
            {
                if (this.Indice < ListaMAC.Count())
                {
                    FaseElenco = FaseComm.SelectDevice;
                    Interroga(this.ListaMAC[this.Indice]);
                    Attesa = 0;
                    return true;
                }
                else
                {
                    StopComm();
                    return false;
                }

            }




            /// <summary>
            ///   Stop the scanning procedure
            /// </summary>
            public void StopComm()
            {
                // The timer is stopped first, so no tick is started after this point. A tick
                // already running can still finish.
                Timer1.Stop();
                FaseElenco = FaseComm.idle;
                Running = false;
                // Completed is raised before Request is reset, so handlers of a list run still see
                // Scanning as true.
                RaiseCompleted();
                Request = TipoRichiesta.Close;
            }

            /// <summary>
            /// The delegates for TibboPort's events. Each passes the TibboPort as sender together
            /// with the matching EventArgs class.
            /// </summary>
            public delegate void NewPortEventHandler(object sender, NewPortEventArgs e);
            public delegate void NewIPEventHandler(object sender, NewIPEventArgs e);
            public delegate void NewPortNumberEventHandler(object sender, NewPortNumberEventArgs e);
            public delegate void NewErrorEventHandler(object sender, NewErrorEventArgs e);

        }

    }
}

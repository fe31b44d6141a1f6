using System;
using System.IO.Ports;
using System.Linq;
using System.Net;

namespace ClassLibrary2
{
    public class VELNOVIOVisual
    {
        /// <summary>
        /// Both hold 0 until ReadProtocol succeeds; it clears them first, so a failed read leaves
        /// them at 0.
        /// </summary>
        private byte _protocollo = 0;
        private byte _estensioni = 0;
        /// <summary>
        /// Frames are built in place: byte 0 is the length, then the command bytes, then the
        /// checksum at index buffTX[0] once Invia has run.
        /// </summary>
        private byte[] buffTX = new byte[20];
        private byte[] buffRX = new byte[20];
        /// <summary>
        /// When true, WriteBytes sends the whole frame before reading the echo; otherwise each byte
        /// waits for its own echo.
        /// </summary>
        private bool fastTX = false;
        private const byte cmd01 = 0x01;

        private CommLibrary.GenericComm Comm1 = new CommLibrary.GenericComm();

        public byte Protocol
        {
            get
            {
                return _protocollo;
            }
        }

        public byte Extension
        {
            get
            {
                return _estensioni;
            }
        }

        public void OpenPort(string Port)
        {
            // The prefix picks the transport; a name shorter than three characters throws from
            // Substring before any branch is tried.
            if (Port.Substring(0, 3) == "COM")
            {
                Comm1.ReadTimeout = 50;
                Comm1.Open(Port, 115200, 8, StopBits.One, Parity.None);
            }
            else if (Port.Substring(0, 4) == "USB:")
            {
                // usb device name
                Comm1.OpenUSB(Port.Substring(4), 115200u, 8, StopBits.One, Parity.None);
            }
            else if (Port.Substring(0, 3) == "IP:")
            {
                // ip address and port
                String[] IPPort = Port.Substring(3).Split(':');
                Comm1.ReadTimeout = 500;    // time out limit
                Comm1.Connect(IPAddress.Parse(IPPort[0]), int.Parse(IPPort[1]));
                Comm1.WriteByte(0);
            }
            else throw new Exception("VELNOVIO-Visual port name error");
            // Drops bytes already received so the first reply read by Invia starts with its count
            // byte.
            Comm1.DiscardInBuffer();
        }

        public void ClosePort()
        {
            Comm1.Close();
        }

        ~VELNOVIOVisual()
        {
            // Close throws with no port open, and an exception in a finalizer ends the process.
            if (Comm1.IsOpen) ClosePort();
        }

        public void ReadProtocol()
        {
            _protocollo = 0;
            _estensioni = 0;

            // send protocol command
            buffTX[0] = 2;
            buffTX[1] = cmd01;
            Invia();

            // protocol reading
            if (buffRX[0] != 2) throw new Exception("VELNOVIO-Visual reading protocol fail");     // risposta non valida
            // After Invia, buffRX[0] = 2 means a reply count byte of 3: extension, protocol, then
            // checksum.
            _estensioni = buffRX[1];
            _protocollo = buffRX[2];
        }

        /// <summary>
        /// The device echoes every byte, and a mismatch throws. Echo bytes land in buffRX, which
        /// Invia then overwrites with the reply.
        /// </summary>
        private void WriteBytes(int count)
        {
            if (fastTX)
            {
                Comm1.WriteBytes(buffTX, count);
                Comm1.ReadBytes(buffRX, count);     // lettura eco
                for (int j = 0; j < count; j++)     // verifica eco
                {
                    if (buffTX[j] != buffRX[j]) throw new Exception("VELNOVIO-Visual communication echo error");
                }
            }
            else
            {
                for (int j = 0; j < count; j++)
                {
                    Comm1.WriteByte(buffTX[j]);
                    buffRX[j] = Comm1.ReadByte();
                    if (buffTX[j] != buffRX[j]) throw new Exception("VELNOVIO-Visual communication echo error");
                }
            }
        }

        private void Invia()
        {
            // Turns the length into the checksum index: 2 becomes 3, so buffTX[3] gets the
            // checksum and four bytes go out.
            buffTX[0]++;

            // checksum
            int cs = 0;
            // Sums indexes 0 to buffTX[0] - 2 modulo 256; for the protocol command that is 3 + 1 =
            // 4.
            for (int j = 0; j < buffTX[0] - 1; j++)
            {
                cs = (cs + buffTX[j]) & 0xff;
            }
            // A zero sum is sent as 1, so the checksum byte is never 0.
            if (cs == 0) cs = 1;
            buffTX[buffTX[0]] = (byte)cs;

            WriteBytes(buffTX[0] + 1);

            // read response
            buffRX[0] = (byte)Comm1.ReadByte();
            // A count n needs indexes 1 to n, so n must stay below 20.
            if (buffRX[0] >= buffRX.Count()) throw new Exception("VELNOVIO-Visual communication response too long");
            byte[] buff = new byte[buffRX[0]];
            Comm1.ReadBytes(buff, buffRX[0]);
            Array.Copy(buff, 0, buffRX, 1, buffRX[0]);

            // The checksum covers the count byte and the whole payload, buffRX[0] to buffRX[n - 1].
            cs = 0;
            for (int j = 0; j < buffRX[0]; j++)
            {
                cs = (cs + buffRX[j]) & 0xff;
            }
            if (buffRX[buffRX[0]] != (cs & 0xff)) throw new Exception("VELNOVIO-Visual communication response check sum error");
            // From here on buffRX[0] holds the payload count, as the callers test it.
            buffRX[0]--;
        }
    }
}

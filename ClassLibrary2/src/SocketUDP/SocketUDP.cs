using System.Collections.Generic;
using System.Diagnostics;
using System.Net.Sockets;
using System.Net;
using System;


namespace SocketUDP
{
    /// <summary>
    /// UDP byte stream over one remote endpoint; datagram bytes beyond what a read asked for are
    /// kept in BufferTemp for the next read.
    /// </summary>
    public class SocketUDP
    {
        private Queue<byte> BufferTemp = new Queue<byte>();
        private UdpClient _socket;
        private int _ReadTimeout=1000;
        private bool _EthernetOpen = false;
        private IPEndPoint EP;
        /// <summary>
        /// The endpoint given to Connect, where Send(byte[], int) goes; Receive changes EP only.
        /// </summary>
        private IPEndPoint Remote;
        public int ReadTimeout
        {
            get { return _ReadTimeout; }
            set { _ReadTimeout = value; }
        }
       
        /// <summary>
        /// Connect to the remote endpoint
        /// </summary>
        /// <param name="IP"> IP address</param>
        /// <param name="Port"> Port number </param>
        public void Connect(IPAddress IP, int Port)
        {
            EP = new IPEndPoint(IP, Port);
            Remote = EP;
            // The socket is bound, not connected, so it can also send to other endpoints (the
            // broadcast address included) and receive replies from any address.
            _socket = new UdpClient(new IPEndPoint(IPAddress.Any, 0));
            _socket.EnableBroadcast = true;
            _EthernetOpen = true;
        }
        public void Close()
        {

            _socket.Close();
            _EthernetOpen = false;
        }
       
        public byte ReadByte()
        {
            // The timeout covers the whole call, not the gap between datagrams; the loop polls
            // without sleeping.
            Stopwatch timer = Stopwatch.StartNew();
            byte result;
            while (true)
            {
                if (BufferTemp.Count > 0)
                {
                    result = BufferTemp.Dequeue();
                    break;

                }
                if (timer.ElapsedMilliseconds > _ReadTimeout)
                {
                    throw new TimeoutException("ReadByte in SocketUDP Exception");

                }
                if (_socket.Available > 0)
                {
                    // Receive updates EP with the sender of the datagram.
                    byte[] buffer = _socket.Receive(ref EP);

                    foreach (byte b in buffer)
                    {
                        BufferTemp.Enqueue(b);
                    }

                }
            }
            return result;

        }
        public void ReadBytes(byte[] Buffer, int Count)
        {
            // ReadTimeout bounds the whole read of Count bytes; on timeout the bytes already read
            // are lost to the caller.
            Stopwatch timer = Stopwatch.StartNew();
            int i = 0;
            while (i < Count)
            {
                if (BufferTemp.Count > 0)
                {
                    Buffer[i] = BufferTemp.Dequeue();
                    i++;
                }
                if (timer.ElapsedMilliseconds > _ReadTimeout)
                {
                    throw new TimeoutException("ReadByte in SocketUDP Exception");

                }
                // A new datagram is taken only once the queued bytes are read, so the order holds.
                if ((BufferTemp.Count == 0) && (_socket.Available > 0))
                {
                    byte[] buffer = _socket.Receive(ref EP);
                    foreach (byte b in buffer)
                    {
                      // Bytes past Count are queued so the next read receives them first.
                      if (i< Count) 
                        {
                            Buffer[i] = b;
                            i++;
                        } else BufferTemp.Enqueue(b);
                        
                    }

                }
            }
        }
        public void Send(byte[] Buffer,int Bytes)
        {
            _socket.Send(Buffer, Bytes, Remote);
        }
        public void Send(byte[] Buffer, int Bytes, IPEndPoint EndPoint)
        {
            _socket.Send(Buffer, Bytes, EndPoint);
        }
        /// <summary>
        /// Replaces Buffer with the next whole datagram and EndPoint with its sender; Count is not
        /// used. With no datagram within ReadTimeout, Buffer is an empty array.
        /// </summary>
        public void ReadBytes(ref byte[] Buffer, int Count, ref IPEndPoint EndPoint)
        {
            Stopwatch timer = Stopwatch.StartNew();
            Buffer = new byte[0];
            while (timer.ElapsedMilliseconds <= _ReadTimeout)
            {
                if (_socket.Available > 0)
                {
                    Buffer = _socket.Receive(ref EndPoint);
                    break;
                }
            }
        }
        public void DiscardInBuffer()
        {
            Stopwatch timer = Stopwatch.StartNew();
            // Returns only after ReadTimeout ms pass with no datagram, so it always blocks at
            // least that long; each datagram restarts the wait.
            while (true)
            {
                if (_socket.Available > 0)
                {
                    _socket.Receive(ref EP);
                    timer.Restart();
                }
                if (timer.ElapsedMilliseconds > _ReadTimeout)
                {
                    break;

                }
            }
            // Bytes queued from earlier datagrams are dropped as well.
            BufferTemp.Clear();

        }
        public bool IsOpen { get { return _EthernetOpen; } }



    }
}

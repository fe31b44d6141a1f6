/*
 * Checks SocketUDP.SocketUDP against a plain UdpClient on loopback. It covers sending to an
 * endpoint, reading a datagram with its sender, carrying bytes over between reads, and an empty
 * result on timeout.
 */
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Xunit;

public class SocketUDPTests
{
    [Fact]
    public void DatagramSentToAnEndpointComesBackWholeWithItsSender()
    {
        using (UdpClient peer = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
        {
            IPEndPoint peerEP = (IPEndPoint)peer.Client.LocalEndPoint;
            SocketUDP.SocketUDP socket = new SocketUDP.SocketUDP();
            socket.Connect(IPAddress.Loopback, 9);
            socket.Send(new byte[] { 1, 2, 3 }, 3, peerEP);
            IPEndPoint from = null;
            byte[] got = peer.Receive(ref from);
            Assert.Equal(new byte[] { 1, 2, 3 }, got);
            peer.Send(new byte[] { 7, 8, 9, 10, 11 }, 5, from);

            byte[] buffer = new byte[100];
            IPEndPoint sender = new IPEndPoint(IPAddress.Any, 0);
            // Although only 1 byte is asked for, the ref overload replaces buffer with the whole
            // five-byte datagram.
            socket.ReadBytes(ref buffer, 1, ref sender);
            Assert.Equal(new byte[] { 7, 8, 9, 10, 11 }, buffer);
            Assert.Equal(peerEP, sender);

            // Bytes kept from one datagram come before those of the next.
            peer.Send(new byte[] { 1, 2, 3 }, 3, from);
            peer.Send(new byte[] { 4, 5 }, 2, from);
            // The first read takes 1. The next four are 2 and 3, left over from that datagram,
            // then 4 and 5.
            socket.ReadBytes(buffer, 1);
            socket.ReadBytes(buffer, 4);
            Assert.Equal(new byte[] { 2, 3, 4, 5 }, buffer.Take(4));

            socket.ReadTimeout = 50;
            socket.ReadBytes(ref buffer, 1, ref sender);
            // With no datagram within the 50 ms timeout, buffer is left as an empty array.
            Assert.Empty(buffer);
            socket.Close();
        }
    }
}

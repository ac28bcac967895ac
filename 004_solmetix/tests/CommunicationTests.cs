using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using solmetix.Communication;
using solmetix.Iris;
using solmetix.Sessions;
using Xunit;

namespace solmetix.Tests
{
    public class CommunicationTests
    {
        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        [Fact]
        public void Hub_PassesJsonBothWays_AndNumbersClientsFromOne()
        {
            int port = FreePort();
            var atServer = new BlockingCollection<(UIReqHeader, string, int)>();
            var atClient = new BlockingCollection<(UIReqHeader, string, int)>();
            var server = new BidirectionalSocket(BidirectionalSocket.RoleType.Server);
            var client = new BidirectionalSocket(BidirectionalSocket.RoleType.Client);
            try
            {
                Assert.Equal(port, server.Start((h, d, n, id) => atServer.Add((h, Encoding.UTF8.GetString(d, 0, n), id)), port));
                Assert.Equal(port, client.Start((h, d, n, id) => atClient.Add((h, Encoding.UTF8.GetString(d, 0, n), id)), port));

                Assert.True(client.Send("{\"Request\":19}") > 0);
                Assert.True(atServer.TryTake(out var got, 5000));
                Assert.Equal((int)UIReqTag.JSON, got.Item1.tag);
                Assert.Equal("{\"Request\":19}", got.Item2);
                Assert.Equal(1, got.Item3);
                Assert.Equal(1, server.HubSocketId);

                Assert.True(server.RelaySend("{}", 0, 1, got.Item3) > 0);
                Assert.True(atClient.TryTake(out var back, 5000));
                Assert.Equal((int)UIReqTag.Relay, back.Item1.tag);
                var relay = new RelayHeader();
                relay.Write(Encoding.UTF8.GetBytes(back.Item2), 0, RelayHeader.SIZE);
                Assert.Equal(1, relay.Target);
                Assert.Equal(0, relay.Source);
                Assert.Equal("{}", back.Item2.Substring(RelayHeader.SIZE));

                Assert.Equal(0, server.Send("{}", 7));   // no such client

                client.Close();
                Assert.True(SpinWait.SpinUntil(() => !server.SocketGroup[1].socket.Connected, 5000));
                Assert.Equal(2, server.SocketGroup.Count); // a closed client stays listed
            }
            finally
            {
                client.Close();
                server.Close(0);
            }
        }

        [Fact]
        public void ClipboardSocket_AnswersDockHello_WithItsVersion()
        {
            var dock = new TcpListener(IPAddress.Loopback, 0);
            dock.Start();
            var clipboard = new ClipboardSocket(BidirectionalSocket.RoleType.Client) { Version = ClipboardSocket.ClipboardVer.V2 };
            try
            {
                Assert.True(clipboard.Start(null, ((IPEndPoint)dock.LocalEndpoint).Port) > 0);
                Assert.Equal(-2, clipboard.Start(null, ((IPEndPoint)dock.LocalEndpoint).Port));
                using (var peer = dock.AcceptSocket())
                {
                    peer.ReceiveTimeout = 5000;
                    peer.Send(new TcpPacketHeader { packetType = 1 }.ToBytes());

                    byte[] reply = new byte[5];
                    int n = 0;
                    while (n < reply.Length)
                        n += peer.Receive(reply, n, reply.Length - n, SocketFlags.None);
                    var header = TcpPacketHeader.FromBytes(reply);
                    Assert.Equal(1, header.packetType);
                    Assert.Equal(100u, header.connectionType);
                }
            }
            finally
            {
                clipboard.Close();
                dock.Stop();
            }
        }

        // A clipboard item's JSON can reach the socket in more than one piece.
        [Fact]
        public void ClipboardSocket_TakesADataPacketThatArrivesInPieces()
        {
            var dock = new TcpListener(IPAddress.Loopback, 0);
            dock.Start();
            var got = new BlockingCollection<string>();
            var clipboard = new ClipboardSocket(BidirectionalSocket.RoleType.Client);
            try
            {
                Assert.True(clipboard.Start((h, d, n, id) => got.Add(Encoding.UTF8.GetString(d, 0, n)), ((IPEndPoint)dock.LocalEndpoint).Port) > 0);
                using (var peer = dock.AcceptSocket())
                {
                    byte[] json = Encoding.UTF8.GetBytes("{\"type\":\"file\",\"name\":\"report.pdf\"}");
                    var ftcHeader = new byte[8];
                    new FTCHeader { JsonLength = (uint)json.Length }.Read(ftcHeader, 0, 8);
                    peer.Send(new TcpPacketHeader { packetType = 5 }.ToBytes());
                    peer.Send(ftcHeader);
                    peer.Send(json, 0, 10, SocketFlags.None);
                    Thread.Sleep(200);
                    peer.Send(json, 10, json.Length - 10, SocketFlags.None);

                    Assert.True(got.TryTake(out _, 5000));
                    Assert.True(got.TryTake(out var text, 5000));
                    Assert.Equal(Encoding.UTF8.GetString(json), text);
                }
            }
            finally
            {
                clipboard.Close();
                dock.Stop();
            }
        }
    }
}

using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using TorriBex.Data.Certificates;
using TorriBex.Messaging;
using TorriBex.Messaging.RalleTix2;
using TorriBex.Net;
using Xunit;

namespace TorriBex.Tests
{
    public class RalleTix2Tests
    {
        private static readonly MacAddress Reader = new MacAddress(new byte[] { 0x02, 0x11, 0x22, 0x33, 0x44, 0x55 });

        private static byte[] Frame(ProtocolMessage message)
        {
            message.SenderId = Reader;
            return RalleTix2Writer.Write(message);
        }

        [Fact]
        public void CertificateValidationResultFrameIsWrittenAndParsedBack()
        {
            var ocsp = new OcspStatus
            {
                ResponseStatus = OcspResponseStatus.Successful,
                CertificateStatus = OcspCertificateStatus.Revoked,
                RevocationReason = CrlReason.KeyCompromise,
            };
            byte[] frame = Frame(MessageBuilder.SendCertificateValidationResult(
                CertificateValidationResult.InvalidCertificate, ocsp, new ScvpStatus { ServerError = "down" }));

            ProtocolMessage parsed = RalleTix2Parser.Parse(frame);

            Assert.Equal(MessageIdTypes.SendCertificateValidationResult, parsed.MessageId);
            Assert.Equal((string)Reader, (string)parsed.SenderId);
            CertificateValidationResult result;
            OcspStatus ocspResult;
            ScvpStatus scvpResult;
            MessageBuilder.ParseSendCertificateValidationResult(parsed, out result, out ocspResult, out scvpResult);
            Assert.Equal(CertificateValidationResult.InvalidCertificate, result);
            Assert.Equal(OcspCertificateStatus.Revoked, ocspResult.CertificateStatus);
            Assert.Equal(CrlReason.KeyCompromise, ocspResult.RevocationReason);
            Assert.Equal("down", scvpResult.ServerError);
        }

        [Fact]
        public void FrameWithBadCrcIsRefused()
        {
            byte[] frame = Frame(MessageBuilder.BeginCertificateValidation(1, new byte[] { 1, 2, 3 }, 30));
            frame[frame.Length - 6] ^= 0x01; // last CRC byte, before the FF FF FF FE end mark

            Assert.Throws<ParserException>(() => RalleTix2Parser.Parse(frame));
        }

        [Fact]
        public void FrameWithBadStartIsRefused()
        {
            byte[] frame = Frame(MessageBuilder.GetCertificateValidationResult());
            frame[0] = 0x00;

            Assert.Throws<ParserException>(() => RalleTix2Parser.Parse(frame));
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static byte[] Exchange(int port, byte[] request)
        {
            using (var client = new TcpClient())
            {
                client.Connect(IPAddress.Loopback, port);
                client.ReceiveTimeout = 10000;
                NetworkStream stream = client.GetStream();
                stream.Write(request, 0, request.Length);
                var response = new MemoryStream();
                var buffer = new byte[4096];
                int read;
                while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
                    response.Write(buffer, 0, read);
                return response.ToArray();
            }
        }

        [Fact]
        public void SingleServerAnswersBeginCertificateValidationAndSurvivesAMalformedFrame()
        {
            byte[] certificate = null;
            int timeout = 0;
            var server = new RalleTix2TcpSingleServer
            {
                LocalAddress = IPAddress.Loopback,
                Port = FreePort(),
                MessageReceived = (msg, ip, protocol, keepAlive) =>
                {
                    if (msg.MessageId != (uint)ReservedMessageIdEnum.BeginCertificateValidation)
                        return MessageBuilder.SendCertificateValidationResult(CertificateValidationResult.None, null, null);
                    byte type;
                    string url;
                    MessageBuilder.ParseBeginCertificateValidation(msg, out type, out certificate, out timeout, out url);
                    return MessageBuilder.SendCertificateValidationResult(CertificateValidationResult.ServerProcessingMessage, null, null);
                },
            };
            server.Start();
            try
            {
                ProtocolMessage invalid = RalleTix2Parser.Parse(Exchange(server.Port, new byte[] { 0x01, 0x02, 0x03 }));
                Assert.Equal(MessageIdTypes.InvalidRequest, invalid.MessageId);

                byte[] reply = Exchange(server.Port, Frame(MessageBuilder.BeginCertificateValidation(1, new byte[] { 0x30, 0x82, 0x01 }, 45)));

                ProtocolMessage response = RalleTix2Parser.Parse(reply);
                CertificateValidationResult result;
                OcspStatus ocsp;
                ScvpStatus scvp;
                MessageBuilder.ParseSendCertificateValidationResult(response, out result, out ocsp, out scvp);
                Assert.Equal(CertificateValidationResult.ServerProcessingMessage, result);
                Assert.Equal(new byte[] { 0x30, 0x82, 0x01 }, certificate);
                Assert.Equal(45, timeout);
            }
            finally
            {
                server.Stop();
            }
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void EmulatorExchangeThrowsWhenTheConnectionIsLostWhileWaitingForTheReply(bool closedByClient)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var client = new EmulatorTCPClient(EmulatorTCPWorkMode.Active);
            Assert.True(client.Connect((IPEndPoint)listener.LocalEndpoint));
            Exception thrown = null;
            var exchange = new System.Threading.Thread(() =>
            {
                try { client.ExchangeMessage(new ProtocolMessage { MessageId = MessageID.EmulatorListReaders }); }
                catch (Exception e) { thrown = e; }
            }) { IsBackground = true };
            using (Socket emulator = listener.AcceptSocket())
            {
                exchange.Start();
                emulator.Receive(new byte[4096]);
                System.Threading.Thread.Sleep(300);
                if (closedByClient)
                    client.Close();
                else
                    emulator.Close();

                Assert.True(exchange.Join(5000));
                Assert.NotNull(thrown);
            }
            listener.Stop();
        }

        [Fact]
        public void UdpClientMessageReachesTheUdpServer()
        {
            var udpPort = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            int port = ((IPEndPoint)udpPort.Client.LocalEndPoint).Port;
            udpPort.Close();
            var received = new System.Threading.ManualResetEventSlim();
            byte[] certificate = null;
            string from = null;
            var server = new RalleTix2UdpServer
            {
                Port = port,
                MessageReceived = (msg, ip, protocol, keepAlive) =>
                {
                    byte type;
                    int timeout;
                    string url;
                    MessageBuilder.ParseBeginCertificateValidation(msg, out type, out certificate, out timeout, out url);
                    from = ip + " " + protocol;
                    received.Set();
                    return null; // no reply: a reply is broadcast to the network
                },
            };
            server.Start();
            try
            {
                var client = new RalleTix2UdpClient { IPAddress = IPAddress.Loopback, Port = port };
                client.ExchangeMessage(MessageBuilder.BeginCertificateValidation(1, new byte[] { 0x30, 0x03, 0x02, 0x01, 0x07 }, 20), new IPEndPoint(IPAddress.Loopback, port));

                Assert.True(received.Wait(10000));
                Assert.Equal(new byte[] { 0x30, 0x03, 0x02, 0x01, 0x07 }, certificate);
                Assert.Equal("127.0.0.1 UDP", from);
            }
            finally
            {
                server.Stop();
            }
        }
    }
}

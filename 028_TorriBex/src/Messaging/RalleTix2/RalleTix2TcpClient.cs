namespace TorriBex.Messaging.RalleTix2
{
    using System;
    using System.Net;
    using System.Net.Sockets;
    using TorriBex.Net;

    /// <summary>
    /// Implements a RalleTix 2 over TCP Client
    /// </summary>
    public class RalleTix2TcpClient : RalleTix2Client, ITcpProtocolClient
    {
        public RalleTix2TcpClient()
            : base()
        {
            ConnectTimout = null;
        }

        /// <inheritdoc/>
        public override TimeSpan? ConnectTimout { get; set; }

        /// <inheritdoc/>
        public IPEndPoint RemoteEndPoint { get; set; }

        /// <inheritdoc/>
        public override ProtocolMessage ExchangeMessage(ProtocolMessage message)
        {
            return this.ExchangeMessage(message, RemoteEndPoint);
        }

        /// <inheritdoc/>
        public ProtocolMessage ExchangeMessage(ProtocolMessage message, IPEndPoint remoteEndPoint)
        {
            //add session to the message. as this client is connected to only one 'node'
            //this has to be done here.
            //we cannot do this for the device application, as may change for each connection
            //in a multiplex environment
            message.SenderId = SenderId;
            
            Socket clientSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp);
            try
            {
                clientSocket.Connect(remoteEndPoint);

                NetworkStream stream = new NetworkStream(clientSocket);

                #region Send Message
                RalleTix2Writer.Write(stream, message);
                #endregion Send Message

                #region Workaround for google nexus 7
                if (message.SenderId.Equals(message.DestinationId)) {

                    System.Threading.Thread.Sleep(2000);
                
                }
                #endregion Workaround 

                #region Receive Response
                ProtocolMessage response = RalleTix2Parser.Parse(stream);
                return response;
                #endregion Receive Response
            }
            catch (ParserException)
            {
                return null;
            }
            catch (SocketException e)
            {
                throw new ConnectionException(TorriBex.Properties.Resource.ConnectionFailedException, e);
            }
            catch (System.IO.IOException e)
            {
                throw new ConnectionException(TorriBex.Properties.Resource.ConnectionFailedException, e);
            }
            finally
            {
                clientSocket.Close(); 
            }
        }
    }
}

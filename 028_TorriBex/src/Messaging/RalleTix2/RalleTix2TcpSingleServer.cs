namespace TorriBex.Messaging.RalleTix2
{
    using System;
    using System.Linq;
    using System.Net;
    using TorriBex.Net;
    using System.Net.Sockets;
    using ProtocolType = TorriBex.Messaging.ProtocolType;
    using System.Threading;
    using System.Security.Permissions;
    using TorriBex.Properties;
    using System.ComponentModel;

    public class RalleTix2TcpSingleServer : MessageHandler, ITcpProtocolServer
    {
        private const int defaultSocketTimeout = 60;

        /// <summary>
        /// Delegate to be called when a new message has been received and
        /// needs to be handled.
        /// 
        /// The delegate takes the form f: ProtocolMessage -> ProtocolMessage, where f is the message
        /// handling function.
        /// </summary>
        private Func<ProtocolMessage, string, ProtocolType, Action, ProtocolMessage> messageReceived;

        /// <summary>
        /// Listener accepting client connections.
        /// </summary>
        private System.Net.Sockets.TcpListener listener;

        /// <summary>
        /// Main thread active indicator.
        /// 
        /// Program is active when listening is true.
        /// </summary>
        private bool listening;

        /// <summary>
        /// Currently accepted client.
        /// </summary>
        private System.Net.Sockets.TcpClient client;

        /// <summary>
        /// Client indicator
        /// </summary>
        private bool acceptedClient;

        /// <summary>
        /// Event that gets fired whenever an error condition occurs.
        /// </summary>
        public event EventHandler<ProtocolServerErrorEventArgs> OnServerError;

        /// <summary>
        /// Client is alive
        /// </summary>
        private volatile bool clientIsAlive;

        /// <summary>
        /// Initialize single message managing RalleTix 2 server.
        /// </summary>
        /// <param name="messageReceived">Function delegate to call when new messages are arrived.</param>
        public RalleTix2TcpSingleServer(Func<ProtocolMessage, string, ProtocolType, Action, ProtocolMessage> messageReceived)
            : this()
        {
            if (messageReceived == null)
            {
                throw new ArgumentNullException();
            }

            this.messageReceived = messageReceived;
            this.SocketTimeout = defaultSocketTimeout;
        }
               

        private ManualResetEvent handleClientWait = new ManualResetEvent(false);
            
        /// <summary>
        /// Initialize RalleTix TCP server.
        /// </summary>
        public RalleTix2TcpSingleServer()
            : base()
        {
            this.messageReceived = null;
            this.SocketTimeout = defaultSocketTimeout;
        }

        /// <summary>
        /// Raises the <see cref="OnServerError"/> event.
        /// </summary>
        /// <param name="ex"></param>
        protected void RaiseOnServerError(Exception ex)
        {
            var onError = this.OnServerError;
            if (onError != null)
            {
                onError(this, new ProtocolServerErrorEventArgs(ex));
            }
        }

        /// <summary>
        /// Gets or sets delegate to be called when a new message has been received and needs to be handled.
        /// 
        /// The delegate takes the form f: ProtocolMessage -> ProtocolMessage, where f is the message
        /// handling function.
        /// </summary>
        public Func<ProtocolMessage, string, ProtocolType, Action, ProtocolMessage> MessageReceived
        {
            get
            {
                return this.messageReceived;
            }
            set
            {
                this.messageReceived = value;
            }
        }

        /// <summary>
        /// Get port.
        /// </summary>
        [DefaultValue(6000)]
        public int Port { get; set; }

        /// <summary>
        /// Get or set local address to listen to.
        /// </summary>
        public IPAddress LocalAddress { get; set; }

        /// <summary>
        /// Get or set socket connection timeout in seconds
        /// </summary>
        public int SocketTimeout { get; set; }

        /// <summary>
        /// Start the thread.
        /// </summary>
        public void Start()
        {
            if (this.messageReceived == null)
            {
                throw new InvalidOperationException(Resource.MessageHandlerDelegateMissingException);
            }

            if (this.LocalAddress == null)
            {
                throw new InvalidOperationException(Resource.MessageHandlerDelegateMissingException);
            }

            if (this.Port == 0)
            {
                throw new InvalidOperationException(Resource.MessageHandlerDelegateMissingException);
            }

            this.listener = new TcpListener(LocalAddress, Port);
            this.listening = true;
            this.listener.Start();
            
            var listenThread = new Thread(new ThreadStart(this.RunListener));
            listenThread.Priority = ThreadPriority.Normal;
            listenThread.IsBackground = true;
            listenThread.Name = "RalleTix2TcpSingleServer";
            listenThread.Start();
        }

        /// <summary>
        /// Stop the message processor thread.
        /// 
        /// The next message of invocation will cause the thread to stop.
        /// </summary>
        public void Stop()
        {
            this.listening = false;

            if (this.listener != null) {
                this.listener.Stop();
            }
        }

        /// <summary>
        /// Run the listening thread, accepting RalleTix2 messages.
        /// </summary>
        private void RunListener(Object state)
        {
            RunListener();
        }



        private void RunListener()
        {
            while (this.listening) {

                try {

	                if (!listener.Pending()) {
                        Thread.Sleep(300);
                        continue;                    
                    }

                    OnAcceptTcpClient();

                } catch (System.InvalidOperationException)
                {
                        //listener stopped
                }
            }
        }

        private void KeepClientAlive() {

            if (IsClientConnected()) {
                clientIsAlive = true; //keep alive
            } else {
                clientIsAlive = false;
            }
        }

        private Boolean IsClientConnected() {
            
            if ((client == null) || (client.Client == null))
                return false;

            if ((client.Client.Connected == false))
                return false;

            if ((SocketUtility.SocketConnected(client.Client) == false))
                return false;

            return true;
        }

        private void OnAcceptTcpClient() {

            client = null;
            acceptedClient = false;
            handleClientWait.Reset();

            Thread newHandler = new Thread(this.HandleClient);
            newHandler.IsBackground = true;
            newHandler.Priority = ThreadPriority.AboveNormal;
            newHandler.Start();

            clientIsAlive = true;
            while (clientIsAlive) {

                clientIsAlive = false;

                // Wait for Handle client...
                if (!handleClientWait.WaitOne(this.SocketTimeout * 1000)){ 

                    if (!clientIsAlive || !IsClientConnected()) {
                        
                        try {

                            if (client != null) {
                                client.Close();
                                RaiseOnServerError(new Exception("Force close dead message handler."));
                            }

                        } catch (Exception exc) {

                            RaiseOnServerError(exc);
                        }

                        if (!newHandler.Join(5000)) {
                            newHandler.Abort();
                        }

                        if (!acceptedClient) {

                            //if there was no connection establishment try to restart the server...
                            try {

                                Stop();

                            } catch {
                            }

                            System.Threading.Thread.Sleep(2000);

                            this.listener = new TcpListener(LocalAddress, Port);
                            this.listening = true;
                            this.listener.Start();
                        }
                    } 
                }     
            }
            
        }

        private void HandleClient() {

            try {

                try {

                    // Get incoming connection
                    client = listener.AcceptTcpClient();                    

                    // Indicate that the client has been accepted.
                    acceptedClient = true;

                    using (NetworkStream stream = client.GetStream()) {

                        #region Read Request
                        IPEndPoint remoteEndPoint = (IPEndPoint)client.Client.RemoteEndPoint;

                        // Receive message
                        ProtocolMessage retVal = null;

                        try {

                            try
                            {
                                retVal = RalleTix2Parser.Parse(stream);
                            }
                            catch (ParserException pe)
                            {
                                ProtocolMessage responseError = MessageBuilder.InvalidRequest(pe.Message);
                                responseError.SenderId = base.SenderId;
                                RalleTix2Writer.Write(stream, responseError);
                                return;
                            }
                            catch (Exception exc)
                            {
                                ProtocolMessage responseError = MessageBuilder.InvalidRequest(exc.Message);
                                responseError.SenderId = base.SenderId;
                                RalleTix2Writer.Write(stream, responseError);
                                return;
                            }

                            retVal = this.messageReceived(retVal, remoteEndPoint.Address.ToString(), ProtocolType.TCP, KeepClientAlive);
                            #endregion 

                            #region Send Response
                            if (retVal != null)
                            {
                                retVal.SenderId = base.SenderId; //Server alway respond...
                                RalleTix2Writer.Write(stream, retVal);
                            }
                            #endregion
                        } finally {
                            if (retVal != null) {
                                retVal.Dispose();
                                retVal = null;
                            }

                            stream.Flush();
                        }
                    }

                } catch {
                }

            } finally {

                try {
                    if (client != null) {
                        client.Close();
                    }
                } catch {
                }

                acceptedClient = true;
                handleClientWait.Set();
            }
        }
    }
}

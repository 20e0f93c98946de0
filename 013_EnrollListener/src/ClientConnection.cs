/*
 * Wraps an accepted client socket and reads its remote IP address and port once, in the
 * constructor. GetClientSrcInfo joins them as "ip:port", which is the key ConnectionHandler stores
 * the connection under.
 */
using System.Net.Sockets;
using System.Net;

namespace EnrollListener
{
	internal class ClientConnection
	{
		private int _Port;
		private bool _IsAuthenticated;
		private Socket _ClientSocket;
		private string _IPAddress = string.Empty;
        /// <summary>
        /// Stays -1 until ConnectionHandler.AddConnection assigns a random index.
        /// </summary>
        private int _ClientIndex = -1;

        public ClientConnection(Socket socket)
		{
			_ClientSocket = socket;
            if (_ClientSocket != null)
            {
                IPEndPoint oIPEndPoint = _ClientSocket.RemoteEndPoint as IPEndPoint;
                _IPAddress = oIPEndPoint.Address.ToString();
                _Port = oIPEndPoint.Port;
            }
		}


		public string IPAddress { get => _IPAddress; }

		public int Port {get => _Port;}
		public bool IsAuthenticated
		{
			get => _IsAuthenticated; set => _IsAuthenticated = value;
		}
		public Socket ClientSocket { get => _ClientSocket; }
        public string GetClientSrcInfo { get => _IPAddress + ":" + _Port; }
        public int ClientIndex { get => _ClientIndex; set => _ClientIndex = value; }
    }
}

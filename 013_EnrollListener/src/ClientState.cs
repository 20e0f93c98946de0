/*
 * Holds the data for one asynchronous socket operation: the socket, the raw buffer that a receive
 * or send uses, and a growing byte array that collects received data until callers remove the
 * bytes they have used from its front.
 */
using System.Net.Sockets;
using System.Net;

namespace EnrollListener
{
	internal class ClientState
	{
        string s_Data = "";
		byte[] b_ByteBuffer;
		Socket s_Socket;
		int i_BytesReceived;
		string _IPEndPoint = string.Empty;
		int _PortEndPoint;
		byte[] _Buffer = new byte[0];

		public ClientState(Socket sSocket, byte[] byteBuffer)
		{
			this.s_Socket = sSocket;
			this.b_ByteBuffer = byteBuffer;
            if (s_Socket != null)
            {
                IPEndPoint oIPEndPoint = s_Socket.RemoteEndPoint as IPEndPoint;
                _IPEndPoint = oIPEndPoint.Address.ToString();
                _PortEndPoint = oIPEndPoint.Port;
            }
        }

		public Socket Socket { get => s_Socket; }
		public byte[] ByteBuffer
		{
			get => b_ByteBuffer; set => b_ByteBuffer = value;
		}
		public byte[] BytesRetrieved
		{
			get => _Buffer; set => _Buffer = value;
		}
		public int BytesReceived { get => i_BytesReceived; }

		public void AddTotalBytes(int count)
		{
			i_BytesReceived = i_BytesReceived + count;
		}


		public string DataReceived { get => s_Data; set => s_Data = value; }

		public void AppendData(string sData)
		{
			s_Data += sData;
		}

        public string GetClientSrcInfo { get => _IPEndPoint + ":" + _PortEndPoint; }

		/// <summary>
		/// Appends the first iBytesReceived bytes of ByteBuffer to the collected array by
		/// allocating a new one, so 10 stored bytes plus 4 received give a 14-byte array.
		/// iBytesReceived must not exceed ByteBuffer's length.
		/// </summary>
		public void AppendData(int iBytesReceived)
		{
			lock (_Buffer)
			{
				byte[] byTemp = new byte[_Buffer.Length + iBytesReceived];
				System.Buffer.BlockCopy(_Buffer, 0, byTemp, 0, _Buffer.Length);
				System.Buffer.BlockCopy(b_ByteBuffer, 0, byTemp, _Buffer.Length, iBytesReceived);
				_Buffer = byTemp;
			}
		}

		/// <summary>
		/// Drops bytes from the front. Asking for more bytes than are stored empties the array
		/// instead of failing.
		/// </summary>
		public void RemoveData(int iBytesToRemove)
		{
			lock (_Buffer)
			{
				if (iBytesToRemove > _Buffer.Length)
				{
					_Buffer = new byte[0];
					return;
				}
				byte[] byTemp = new byte[_Buffer.Length - iBytesToRemove];
				System.Buffer.BlockCopy(_Buffer, iBytesToRemove, byTemp, 0, _Buffer.Length - iBytesToRemove);
				_Buffer = byTemp;
			}
		}
	}
}

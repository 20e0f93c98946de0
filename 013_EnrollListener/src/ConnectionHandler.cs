/*
 * Keeps a process-wide registry of client connections keyed by "ip:port", plus a table that maps
 * each connection's random index back to that key. It adds, closes, removes and broadcasts over
 * these connections. Every change made here happens while the lock on the connection dictionary is
 * held. Sends go through BeginSend, but each call waits for completion before returning. Errors
 * from closing or sending are logged rather than thrown.
 */
using System;
using System.Net.Sockets;
using System.Net;
using System.Collections.Generic;
using System.Text;
using System.Collections;

namespace EnrollListener
{
	internal class ConnectionHandler
	{
        private static Dictionary<string, ClientConnection> _ActiveConnections = new Dictionary<string, ClientConnection>();
        /// <summary>
        /// Maps a connection's random index to its "ip:port" key. Entries are added and removed
        /// together with the matching dictionary entry.
        /// </summary>
        private static Hashtable _ClientIndices = new Hashtable();
        private static Random _RandomGenerator = new Random();
		public static Dictionary<string, ClientConnection> ActiveConnections { get => _ActiveConnections; }
        public static Hashtable ClientIndices { get => _ClientIndices; }

		public static void AddConnection(ClientConnection connection)
		{
			lock (_ActiveConnections)
			{
                // The index is drawn while the lock is held, so the uniqueness check in
                // GenerateRandomIndex sees a stable table. Dictionary.Add throws if the same
                // "ip:port" is already registered.
                connection.ClientIndex = GenerateRandomIndex();
                _ClientIndices.Add(connection.ClientIndex, connection.GetClientSrcInfo);
				_ActiveConnections.Add(connection.GetClientSrcInfo, connection);
			}
		}

		public static void RemoveConnection(Socket socket, string sIpAddress, int iPort)
		{
			try
			{
				lock (_ActiveConnections)
				{
					// Matches on the stored IP and port and closes the socket passed in, waiting
					// up to one second. Both table entries are removed even if closing fails. The
					// break is required because changing the dictionary inside foreach would
					// invalidate the enumerator.
					foreach (KeyValuePair<string, ClientConnection> active in _ActiveConnections)
					{
						if (active.Value.IPAddress.Equals(sIpAddress) && active.Value.Port.Equals(iPort))
						{
							try
							{
								socket.Close(1);
								socket = null;
                                Logger.ClientLogger.InfoFormat("Connection from {0} has been terminated.", active.Value.GetClientSrcInfo);
                            }
                            catch (Exception ex2)
							{
								Logger.ClientLogger.ErrorFormat("An error has occurred while shutting down connection from {0}: {1}", active.Value.GetClientSrcInfo, ex2.Message);
                            }
                            _ClientIndices.Remove(active.Value.ClientIndex);
                            _ActiveConnections.Remove(active.Value.GetClientSrcInfo);
							break;
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.ClientLogger.ErrorFormat("An error has occurred while in RemoveActiveConnection: {0}", ex.Message);
			}
		}

		public static void RemoveConnection(Socket socket)
		{
			try
			{
				// A null socket leaves port at -1, which no registered connection can have, so
				// nothing is removed.
				string sIpAddress = "";
				int iPort = -1;
				if (socket != null)
				{
					IPEndPoint oIPEndPoint = socket.RemoteEndPoint as IPEndPoint;
					sIpAddress = oIPEndPoint.Address.ToString();
					iPort = oIPEndPoint.Port;
				}
				lock (_ActiveConnections)
				{
					foreach (KeyValuePair<string, ClientConnection> active in _ActiveConnections)
					{
						if (active.Value.IPAddress.Equals(sIpAddress) && active.Value.Port.Equals(iPort))
						{
							try
							{
								socket.Close(1);
								socket = null;
                                Logger.ClientLogger.InfoFormat("Connection from {0} has been terminated.", active.Value.GetClientSrcInfo);
                            }
                            catch (Exception ex2)
							{
								Logger.ClientLogger.ErrorFormat("An error has occurred while shutting down connection from {0}: {1}", active.Value.GetClientSrcInfo, ex2.Message);
                            }
                            _ClientIndices.Remove(active.Value.ClientIndex);
                            _ActiveConnections.Remove(active.Value.GetClientSrcInfo);
							break;
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.ClientLogger.ErrorFormat("An error has occurred while in RemoveActiveConnection: {0}", ex.Message);
			}
		}

		public static void RemoveConnection(string sKey)
		{
			try
			{
				lock (_ActiveConnections)
				{
					if (_ActiveConnections.ContainsKey(sKey))
					{
						try
						{
							// Unlike the other overloads, this closes the connection's own stored
							// socket. The entry is read for logging and for its index before it is
							// removed.
							_ActiveConnections[sKey].ClientSocket.Close(1);
							Logger.ClientLogger.InfoFormat("Connection from {0} has been terminated.", _ActiveConnections[sKey].GetClientSrcInfo);
						}
						catch (Exception ex2)
						{
							Logger.ClientLogger.ErrorFormat("An error has occurred while shutting down connection from {0}: {1}", _ActiveConnections[sKey].GetClientSrcInfo, ex2.Message);
                        }
                        _ClientIndices.Remove(_ActiveConnections[sKey].ClientIndex);
                        _ActiveConnections.Remove(sKey);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.ClientLogger.ErrorFormat("An error has occurred while in RemoveConnection: {0}", ex.Message);
			}
		}

		public static void RemoveAllConnections()
		{
			lock (_ActiveConnections)
			{
				foreach (KeyValuePair<string, ClientConnection> active in _ActiveConnections)
				{
					try
					{
						active.Value.ClientSocket.Close(1);
						Logger.ClientLogger.InfoFormat("Successfully shut down the client socket from {0}", active.Value.GetClientSrcInfo);
					}
					catch (Exception ex)
					{
						Logger.ClientLogger.ErrorFormat("An error has occurred in shutting down the client socket: {0}", ex.Message);
					}
				}
				// Both tables are cleared only after the loop, because clearing during enumeration
				// would break it. A socket that fails to close is still dropped.
				_ActiveConnections.Clear();
                _ClientIndices.Clear();
				Logger.ClientLogger.Info("All clients disconnected.");
			}
		}

		public static void SendMessage(ClientConnection active, byte[] bData)
		{
			try
			{
				ClientState oState = new ClientState(active.ClientSocket, bData);
				// WaitOne blocks until the send finishes, so callers, including SendToAll while it
				// holds the lock, send to one connection at a time. The ClientState lets
				// EndSendCallback reach the socket.
				active.ClientSocket.BeginSend(oState.ByteBuffer, 0, oState.ByteBuffer.Length, SocketFlags.None, EndSendCallback, oState).AsyncWaitHandle.WaitOne();
			}
			catch (Exception ex)
			{
				Logger.ClientLogger.ErrorFormat("An Exception has occurred in ConnectionHandler.SendMessage: {0} [Source={1}]", ex.Message, ex.Source);
			}
		}

		public static void SendToAll(string sData)
		{
			// ASCII encoding turns any character outside 0-127 into '?', and the same bytes go to
			// every connection.
			byte[] byteData = Encoding.ASCII.GetBytes(sData);
			lock (_ActiveConnections)
			{
				foreach (KeyValuePair<string, ClientConnection> active in _ActiveConnections)
				{
					SendMessage(active.Value, byteData);
				}
			}
		}

		private static void EndSendCallback(IAsyncResult ar)
		{
			try
			{
				ClientState oState = ar.AsyncState as ClientState;
				// EndSend reports the bytes actually sent. A socket disposed before completion
				// raises ObjectDisposedException, which is ignored without logging.
				int iBytesSent = oState.Socket.EndSend(ar);
                Logger.ClientLogger.InfoFormat("Sent {0} bytes to {1}", iBytesSent, oState.GetClientSrcInfo);
            }
            catch (ObjectDisposedException)
			{
            }
			catch (Exception ex)
			{
				Logger.ClientLogger.ErrorFormat("An Exception has occurred in ConnectionHandler.EndSendCallback: {0} [Source={1}]", ex.Message, ex.Source);
			}
		}

        private static int GenerateRandomIndex()
        {
            // The upper bound is exclusive, so indices run from 1 to 999999998. On a collision it
            // draws again recursively, relying on the caller holding the lock.
            int iRandomIndex = _RandomGenerator.Next(1, 999999999);
            if (_ClientIndices.ContainsKey(iRandomIndex))
                return GenerateRandomIndex();
            return iRandomIndex;
        }
    }
}

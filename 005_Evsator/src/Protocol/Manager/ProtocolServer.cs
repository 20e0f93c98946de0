/*
 * Runs a TCP server on its own thread that accepts clients and serves each one on a thread-pool
 * thread. For each connection it sends one byte saying whether TLS follows, optionally
 * authenticates as server, reads a ProtocolMessage and gives it, with a fresh response of code 0
 * and the client address, to the handler delegate. It then sends the response and closes the
 * client. Stop asks the thread to end and aborts it if it has not stopped after about two seconds.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Net.Sockets;
using System.Net.Security;
using System.IO;
using System.Net;
using System.Security.Authentication;
using System.Threading;
using log4net;

namespace Evsator.Protocol.Manager
{
	/// <summary>
	/// Implementation of a synchronous (blocking) network server responding to protocol messages from clients.
	/// </summary>
	internal class ProtocolServer : IProtocolServer
	{
		private readonly IPAddress _address;
		private readonly int _port;
		private readonly ProtocolServerHandler _handler;
		private readonly bool _useSsl;
		private readonly X509Certificate _certificate;

		private Thread _serverExecutionThread;

		// These are accessed from both threads and being set:

		private volatile bool _running;
		/// <summary>
		/// Polled by the listening loop; ServerExecutionThread resets it at both start and end.
		/// </summary>
		private volatile bool _requestStop;
		private volatile bool _stopped = true;

		static readonly ILog log = LogManager.GetLogger(typeof(ProtocolServer));

		public ProtocolServer(IPAddress address, int port, bool useSsl, X509Certificate certificate, ProtocolServerHandler handler)
		{
			_address = address;
			_port = port;
			_useSsl = useSsl;
			_certificate = certificate;
			_handler = handler;
		}

		public void Start()
		{
			// Calling Start again while the thread exists does nothing.
			if (_serverExecutionThread == null)
			{
				_serverExecutionThread = new Thread(ServerExecutionThread);
				_serverExecutionThread.Start();

				FireProgressEvent("Server thread started");
			}
		}

		public void Stop()
		{
			if (_serverExecutionThread != null)
			{
				_requestStop = true;

				FireProgressEvent("Server stop requested");

				WaitForThreadToEnd();

				_serverExecutionThread = null;

				FireProgressEvent("Server stopped");
			}
		}

		public bool Stopped
		{
			get
			{
				return _stopped;
			}
		}

		public bool Running
		{
			get
			{
				return _running;
			}
		}

		void WaitForThreadToEnd()
		{
			if (_serverExecutionThread != null)
			{
				// Ask thread to stop
				_requestStop = true;

				// Wait for a while for the thread to stop

				const int WAIT_TIME = 200;

				int waitTime = WAIT_TIME * 5;

				// Each pass joins for up to 200 ms, then sleeps 200 ms; after five failed joins
				// waitTime reaches zero and the thread is aborted.
				while (waitTime > 0 && !_serverExecutionThread.Join(WAIT_TIME))
				{
					Thread.Sleep(WAIT_TIME);

					waitTime -= WAIT_TIME;
				}

				// If it still hasn't stopped, use the big hammer

				if (waitTime <= 0)
					_serverExecutionThread.Abort();
			}
		}

		private void ServerExecutionThread()
		{
			_stopped = false;

			_running = true;

			// Reset stop request

			_requestStop = false;

			TcpListener listener = null;

			try
			{
				listener = new TcpListener(_address, _port);

                // Clearing IPv6Only lets an IPv6 listening address also accept IPv4 clients.
                listener.Server.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, false);

                listener.Start();

				FireProgressEvent("Entering listening loop");

				while (!_requestStop)
				{
					// While waiting for a connection, periodically check for a stop request

					try
					{
						// Pending keeps AcceptTcpClient from blocking, so with the sleep below
						// each pass accepts at most one client and a stop request is seen within
						// about 200 ms.
						if (listener.Pending())
						{
							TcpClient client = listener.AcceptTcpClient();

							FireProgressEvent("Connection accepted, queueing request");

							ThreadPool.QueueUserWorkItem(ThreadPoolHandler, client);
						}

						Thread.Sleep(200);
					}
					catch (Exception ex)
					{
						// Errors inside the loop are logged and listening goes on.
						FireProgressEvent(String.Format("{0} in listening loop", ex.GetType().Name), ex);
					}
				}
			}
			catch (Exception ex)
			{
				// A failure creating or starting the listener ends the thread; the finally block
				// then marks the server stopped.
				log.ErrorFormat("Error starting protocol server: {0}", ex.Message);
			}
			finally
			{
				if (listener != null)
					listener.Stop();

				_stopped = true;

				_running = false;

				_requestStop = false;
			}
		}

		private void ThreadPoolHandler(object newClient)
		{
			TcpClient client = (TcpClient) newClient;

			try
			{
				using (NetworkStream stream = client.GetStream())
				{
					log.InfoFormat("Receiving protocol message from {0}.", client.Client.RemoteEndPoint);

					FireProgressEvent("Receiving protocol message");

					// Make sure this is set before any stream operations so the client knows to renegotiate
					log.DebugFormat("UseSsl={0}", _useSsl);
					// The client reads this byte on the plain stream to learn whether TLS
					// negotiation follows, so it must be the first byte sent.
					stream.WriteByte((byte)(_useSsl ? 1 : 0));

					// Move to SSL stream if desired
					Stream stm = stream;
					if (_useSsl)
					{
						// The inner stream is left open for the using block; authentication asks
						// no client certificate, allows TLS 1.2 and skips revocation checks.
						SslStream sslStream = new SslStream(stream, true);

						// Authenticate as the server
						sslStream.AuthenticateAsServer(_certificate, false, SslProtocols.Tls12, false);

						stm = sslStream;
					}

					// Get the message
					ProtocolMessage message = ProtocolMessage.FromStream(stm);

					// Instantiate the return message
					ProtocolMessage responseMessage = new ProtocolMessage(0);

					FireProgressEvent("Invoking message handler");

					// The handler fills responseMessage in place, and it is sent back on the same
					// stream the request came in on.
					_handler((ProtocolMessage) message, responseMessage, ((IPEndPoint)client.Client.RemoteEndPoint).Address);

					FireProgressEvent("Returning response object", responseMessage.Name);

					responseMessage.Send(stm);
				}
			}
			catch (Exception ex)
			{
				// A failure with one client is logged and closes only that connection.
				FireProgressEvent(String.Format("{0} in pool thread handling", ex.GetType().Name), ex);
			}
			finally
			{
				if (client != null)
					client.Close();
			}

		}

		static void FireProgressEvent(string eventDescription)
		{
			FireProgressEvent(eventDescription, null);
		}

		static void FireProgressEvent(string eventDescription, object arg)
		{
			// Exceptions are logged as errors with message and stack trace; any other argument is
			// appended to a debug line after a colon.
			if (arg != null && arg is System.Exception)
			{
				log.ErrorFormat(string.Format("{0}: {1}", eventDescription, ((Exception) arg).Message));
				log.ErrorFormat("Exception {0}, stack: {1}", arg.GetType(), ((Exception)arg).StackTrace);
			}
			else
			{
				log.DebugFormat(string.Format("{0}{1}", eventDescription, arg == null ? "" : ": " + arg));
			}
		}
	}
}

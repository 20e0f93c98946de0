/*
 * Keeps one TCP connection to an emulator and carries protocol messages over it in two ways.
 * ExchangeMessage writes a message and blocks until a reply is parsed. AsyncRead starts a
 * thread-pool loop that parses each incoming message and hands it to a callback. Both paths parse
 * under netLock, so an exchange and the background loop never read the same bytes. Connect must
 * succeed first; until then workStream is null, Write sends nothing and Read returns null. In
 * Passive mode, ExchangeMessage and AsyncRead return without any I/O.
 */
namespace TorriBex.Messaging.RalleTix2 {
    using System;
    using System.Linq;

    using System.IO;
    using System.Net;
    using System.Net.Sockets;
    using System.Threading;

    using System.Diagnostics.CodeAnalysis;
    using System.Globalization;
    using TorriBex.Net;

    public class EmulatorTCPClient {

        #region Members

        /// <summary>
        /// Held around every parse, and around the write/read pair in ExchangeMessage, so the
        /// background reader and an exchange never interleave on the stream.
        /// </summary>
        private Object netLock = new object();

        /// <summary>
        /// Generation counter for background readers. AsyncRead and Close increment it, and a
        /// ReadFunc loop keeps running only while the value it was started with is still current.
        /// </summary>
        private int readerGeneration;

        private TcpClient tcp;
        private NetworkStream workStream;
        /// <summary>
        /// Stamped onto every outgoing message in Write, just before serialization.
        /// </summary>
        private MacAddress SenderId;
        private ProtocolHandler MessageHandler;

        /// <summary>
        /// Passive makes AsyncRead and ExchangeMessage return at once; any other mode allows both.
        /// </summary>
        public EmulatorTCPWorkMode workMode;

        #endregion

        #region Constructors

        public EmulatorTCPClient(EmulatorTCPWorkMode mode)
            : base() {
            // Takes the first Ethernet adapter whose description, upper-cased with the invariant
            // culture, does not contain "USB CABLE". Adapters with a null description are skipped
            // as well.
            var firstAdapter = NetworkAdapters.GetAdapterInfo()
                .Where(x => x.Type == AdapterType.Ethernet && (x.Description != null && !x.Description.ToUpper(CultureInfo.InvariantCulture).Contains("USB CABLE"))).FirstOrDefault();

            if (firstAdapter == null) {
                // With no matching adapter, outgoing messages carry MacAddress.Empty as their
                // sender id.
                SenderId = MacAddress.Empty;
            }
            else {
                SenderId = firstAdapter.Address;
            }

            workMode = mode;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Write a protocol message to the EmulatorTCPSocket.
        /// </summary>
        private void Write(ProtocolMessage message) {

            // A missing or non-writable stream, or a null message, means nothing is sent and no
            // error is raised.
            if ((this.workStream != null) && workStream.CanWrite && (message != null)) {
                try {
                    // The message is serialized into memory first, so it reaches the socket in a
                    // single Write followed by Flush. SenderId is set before serializing so the
                    // written bytes include it.
                    MemoryStream ms = new MemoryStream();
                    message.SenderId = this.SenderId;
                    RalleTix2Writer.Write(ms, message);
                    var buff = new byte[ms.Length];
                    ms.Seek(0, SeekOrigin.Begin);
                    ms.Read(buff, 0, buff.Length);

                    this.workStream.Write(buff, 0, buff.Length);
                    this.workStream.Flush();
                } catch (Exception)  {
                    // Writer and socket exceptions reach the caller unchanged.
                    throw;
                }
            }
        }

        /// <summary>
        /// Waits until a message becomes available in the stream. This method does not return unless
        /// a valid message has been received; it throws when the connection drops or is closed.
        /// This method must be thread safe.
        /// </summary>
        /// <returns>
        /// Received Protocol Message
        /// </returns>
        private ProtocolMessage Read() {

            // Returns null only when there is no readable stream; otherwise it loops until a
            // message is parsed or an exception ends it.
            if (this.workStream != null && this.workStream.CanRead) {
                while (true) {
                    try {
                        if (this.workStream.DataAvailable) {
                            var msg = RalleTix2Parser.Parse(this.workStream);

                            // Bytes already available after the parsed message are read and thrown
                            // away, so the next parse starts on data that arrives later.
                            while (this.workStream.DataAvailable) {
                                this.workStream.ReadByte();
                            }

                            return msg;
                        } else if (this.tcp.Client.Poll(0, SelectMode.SelectRead) && !this.workStream.DataAvailable) {
                            throw new IOException("The connection was closed.");
                        } else {
                            // Checks again every 200 ms while waiting for data.
                            System.Threading.Thread.Sleep(200);
                        }
                    } catch (Exception) {
                        throw;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Async read from the Emulator.
        /// Handler is called when data is present.
        /// If work mode is active, the thread reads data as soon the are present,
        /// Else, data are discarded.
        /// </summary>
        /// <param name="handler"></param>
        public void AsyncRead(ProtocolHandler handler) {
           
            if (workMode == EmulatorTCPWorkMode.Passive)
                return;

            MessageHandler = handler;
            // Interlocked.Increment returns the new generation, which becomes this reader's state.
            // For example, the first call starts reader 1; a second call starts reader 2, and
            // reader 1 sees 2 ≠ 1 and leaves its loop.
            ThreadPool.QueueUserWorkItem(this.ReadFunc, Interlocked.Increment(ref readerGeneration));
        }

        private void ReadFunc(Object state) {
            
            // CompareExchange with 0 and 0 leaves the value unchanged, so it serves here as an
            // atomic read of readerGeneration.
            while ((int)state == Interlocked.CompareExchange(ref readerGeneration, 0, 0)) {
                // Any exception in an iteration, including a parse failure or a closed stream, is
                // swallowed and the loop tries again.
                try {
                    if (this.workStream != null && this.workStream.CanRead) {
                        if (this.workStream.DataAvailable) {
                            ProtocolMessage msg;
                            lock (netLock) {
                                // Checked again inside the lock because an ExchangeMessage may
                                // have consumed the data after the outer check; continue releases
                                // the lock and re-tests the generation.
                                if (!this.workStream.DataAvailable)
                                    continue;
                                msg = RalleTix2Parser.Parse(this.workStream);

                                while (this.workStream.DataAvailable) {
                                    this.workStream.ReadByte();
                                }
                            }


                            // The callback runs outside the lock, so exchanges on other threads
                            // are not blocked while it works.
                            MessageHandler(msg);
                        }
                        else {
                            System.Threading.Thread.Sleep(100);
                        }
                    }
                }
                catch (Exception) {
                }
            }
        }

        /// <summary>
        /// Sends a ReaderMessage and waits for the RegisterMessage. This is a singe transaction that
        /// includes Sent and ReceiveMessage. This method must be thread safe.
        /// </summary>
        /// <returns>
        /// A RegisterMessage protocol message.
        /// </returns>
        public ProtocolMessage ExchangeMessage(ProtocolMessage message) {

            if (workMode == EmulatorTCPWorkMode.Passive)
                return null;

            ProtocolMessage msg;

            // Write and Read share one lock so the background reader cannot take the reply meant
            // for this exchange.
            lock (netLock) {
                Write(message);
                msg = Read();
            }

            return msg;
        }

        /// <summary>
        /// Closes connection
        /// </summary>
        public void Close() {
            // The generation is bumped before the stream closes, so a background reader stops
            // instead of retrying on the closed stream.
            Interlocked.Increment(ref readerGeneration);
            if (workStream != null)
                workStream.Close();
            if (tcp != null)
                tcp.Close();
        }

        public Boolean Connect(IPEndPoint addr) {

            if (tcp == null) {
                tcp = new TcpClient();
            }
            else {
                if (workStream != null) {
                    workStream.Close();
                }

                // A closed TcpClient cannot connect again, so the old one is closed and replaced
                // with a new instance.
                tcp.Client.Close();
                tcp.Close();
                tcp = new TcpClient();
            }

            try {
                tcp.Connect(addr);
                workStream = tcp.GetStream();

            }
            catch (Exception) {
                // On failure workStream is cleared, Write then sends nothing, and false is
                // returned instead of an exception.
                workStream = null;
                return false;
            }

            return true;
        }
        #endregion


    }
}

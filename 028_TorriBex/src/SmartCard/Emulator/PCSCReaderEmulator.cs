/*
 * Implements IReader by forwarding reader operations as ProtocolMessages over TCP to an emulator
 * shell instead of a physical PC/SC reader. The shell's IP is read once from an XML config into
 * static fields. A lazily created active client on port 8003 carries request/reply exchanges, and
 * a passive client on port 8004, started when a reader is created, receives messages pushed by the
 * shell and hands them to CommandHandler. Card detection spans both channels: CardPresent sends
 * the request, and CommandHandler records the answer in static flags guarded by MessageLock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using TorriBex.Messaging;
using TorriBex.Messaging.RalleTix2;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Reader.PCSC;
using System.IO;

namespace TorriBex.SmartCard.Emulator
{
    public class PCSCReaderEmulator : IReader, IDisposable
    {
        //port and ip of the Shell that the emulator connect to.
        static string shellIP = null;
        static int shellPort = 0;

        /// <summary>
        /// Detection state shared by all instances. DetectorMessageSent keeps CardPresent from
        /// resending the request while an answer is pending, and CardDetected holds an answer until
        /// CardPresent consumes it.
        /// </summary>
        static bool DetectorMessageSent = false;    //已经向服务器发送过卡检测消息
        static bool CardDetected = false;         //服务器已经返回过卡检测消息
        static object MessageLock = new object();

        /// <summary>
        /// Asks the shell to create a reader with this name. The passive channel is opened only on
        /// Success; otherwise construction fails with an exception. Each successful construction
        /// replaces the shared passive client.
        /// </summary>
        public PCSCReaderEmulator(string readerName)
        {
            this.readerName = readerName;
            ProtocolMessage message = new ProtocolMessage();
            message.MessageId = MessageID.EmulatorCreateReader;
            ProtocolData data = new ProtocolData();
            data.Tag = ProtocolDataTag.Byte;
            data.Set(readerName);
            message.DataElements.Add(data);

            ProtocolMessage result = ExchangeMessage(message);
            if (result.MessageId == MessageID.Success)
            {
                SmartcardBuffer();
            }
            else
            {
                throw new Exception("SmartCardReaderEmulator create failed");
            }
        }

        /// <summary>
        /// Loads the address only once, since a non-null shellIP ends later calls at once. A
        /// missing config file, or a missing or unparsable ServerIP/ServerPort node, is reported as
        /// an Exception carrying the cause's message.
        /// </summary>
        private static void readServerAddr()
        {
            if (shellIP != null)
                return;
            if (File.Exists("\\Windows\\EmulatorShell.xml") != true)
            {
                throw new Exception("Config File dose not exist, please connect to server first!");
            }
            try
            {
                //Read the PCD Emualtor IP and port from the config file.
                XmlDocument xmlDoc = new XmlDocument();
                // Keeps the document from resolving external references while it loads.
                xmlDoc.XmlResolver = null;
                xmlDoc.Load("\\Windows\\EmulatorShell.xml");
                XmlNode ip = xmlDoc.SelectSingleNode("//ShellConfig/ServerIP");
                XmlNode port = xmlDoc.SelectSingleNode("//ShellConfig/ServerPort");
                shellIP = ip.InnerText;
                shellPort = int.Parse(port.InnerText);
            }
            catch (Exception e)
            {
                throw new Exception("read config file err:" + e.Message);
            }
        }

        /// <summary>
        /// Exchange command with emulator server.
        /// </summary>
        /// <param name="message">The message to be sent.</param>
        private static ProtocolMessage ExchangeMessage(ProtocolMessage message)
        {
            // Any failure, including a null reply, is retried. The first attempt creates and
            // connects the active client if none exists, and each retry reconnects it. count is
            // compared before it is incremented, so there are 11 attempts in all (count 0 through
            // 10) before an InvalidData message with the last error text is returned. Callers
            // therefore get no exception from here and must check MessageId instead.
            int count = 0;
            while (true)
            {
                try
                {
                    if (emulatorTCPClient == null && count <= 0)
                    {

                        readServerAddr();

                        emulatorTCPClient = new EmulatorTCPClient(EmulatorTCPWorkMode.Active);
                        emulatorTCPClient.Connect(new System.Net.IPEndPoint(System.Net.IPAddress.Parse(shellIP), 8003));

                    }
                    else if (count > 0)
                    {
                        emulatorTCPClient.Connect(new System.Net.IPEndPoint(System.Net.IPAddress.Parse(shellIP), 8003));
                    }
                    var response = emulatorTCPClient.ExchangeMessage(message);
                    if (response == null)
                    {
                        throw new ArgumentException("response error!");
                    }
                    return response;
                }
                catch (Exception ex)
                {

                    if (count++ < 10)
                    {
                        continue;
                    }
                    ProtocolMessage data = MessageBuilder.InvalidData(ex.Message);
                    return data;
                }
            }
        }

        /// <summary>
        /// Prepare Smart Card Emulator Buffer
        /// </summary>
        private static void SmartcardBuffer()
        {
            // Opens the passive channel on port 8004 and registers CommandHandler, which is then
            // called for each message the shell sends on that channel.
            readServerAddr();
            SmartcardTCPClient = new EmulatorTCPClient(EmulatorTCPWorkMode.Passive);
            SmartcardTCPClient.Connect(new System.Net.IPEndPoint(System.Net.IPAddress.Parse(shellIP), 8004));
            SmartcardTCPClient.AsyncRead(CommandHandler);
        }

        #region IReader Members

        /// <summary>
        /// Sent as the first Byte element of every per-reader message; Name reads and writes this
        /// same field.
        /// </summary>
        public string readerName = "ReaderEmulator";
        /// <summary>
        /// Lists the readers.
        /// </summary>
        public static PCSCReader.ScardError ListReaders(out string[] readers)
        {
            // The reply holds one Byte-tagged element per reader name. A Success reply with no
            // such elements is still reported as SCARD_F_UNKNOWN_ERROR with an empty array, and so
            // is any non-Success reply.
            ProtocolMessage message = new ProtocolMessage();
            message.MessageId = MessageID.EmulatorListReaders;
            ProtocolMessage result = ExchangeMessage(message);
            if (result.MessageId == MessageID.Success)
            {
                var data = result.DataElements.Where(x => x.Tag == ProtocolDataTag.Byte);
                if (data != null && data.Count() > 0)
                {
                    readers = new string[data.Count()];
                    for (int i = 0; i < data.Count(); i++)
                    {
                        readers[i] = data.ToArray()[i].AsString();
                    }
                    return PCSCReader.ScardError.SCARD_S_SUCCESS;
                }
                else
                {
                    readers = new string[0];
                    return PCSCReader.ScardError.SCARD_F_UNKNOWN_ERROR;
                }
            }
            readers = new string[0];
            return PCSCReader.ScardError.SCARD_F_UNKNOWN_ERROR;

        }

        public bool IsOpen { get; private set; }
        public string Name
        {
            get
            {
                return readerName;
            }
            set
            {
                readerName = value;
            }
        }

        public void Close()
        {
            // IsOpen is cleared only when the shell confirms; otherwise it keeps its value.
            ProtocolMessage message = new ProtocolMessage();
            message.MessageId = MessageID.EmulatorCloseReader;
            ProtocolData data = new ProtocolData();
            data.Tag = ProtocolDataTag.Byte;
            data.Set(readerName);
            message.DataElements.Add(data);
            ProtocolMessage result = ExchangeMessage(message);
            if (result.MessageId == MessageID.Success)
            {
                IsOpen = false;
            }
        }

        public byte[] PowerOnCard()
        {
            // Asks the shell to insert a card in this reader and returns a copy of the reply's
            // first Byte element as the ATR. It returns an empty array when the reply is not
            // Success or has no such element.
            ProtocolMessage message = new ProtocolMessage();
            message.MessageId = MessageID.EmulatorInsertCard;
            ProtocolData data = new ProtocolData();
            data.Tag = ProtocolDataTag.Byte;
            data.Set(readerName);
            message.DataElements.Add(data);
            ProtocolMessage result = ExchangeMessage(message);
            byte[] atr = new byte[0];
            if (result.MessageId == MessageID.Success)
            {
                var dataElements = result.DataElements.Where(x => x.Tag == ProtocolDataTag.Byte);
                if (dataElements != null && dataElements.Count() > 0)
                {
                    atr = new byte[dataElements.ToArray()[0].Value.Length];
                    dataElements.ToArray()[0].Value.CopyTo(atr, 0);
                }
            }
            return atr;
        }

        public void PowerOffCard()
        {
            // The reply is ignored, so a failed removal goes unnoticed here.
            ProtocolMessage message = new ProtocolMessage();
            message.MessageId = MessageID.EmulatorRemoveCard;
            ProtocolData data = new ProtocolData();
            data.Tag = ProtocolDataTag.Byte;
            data.Set(readerName);
            message.DataElements.Add(data);
            ExchangeMessage(message);
        }

        public byte[] ExchangeAPDU(byte[] command)
        {
            // Sends the reader name and the command as two Byte elements and returns a copy of the
            // reply's first Byte element. Any failure yields an empty array, which callers such as
            // RefugeeCard treat as an error because it is shorter than two status bytes.
            ProtocolMessage message = new ProtocolMessage();
            message.MessageId = MessageID.EmulatorExchangeAPDU;
            ProtocolData data = new ProtocolData();
            data.Tag = ProtocolDataTag.Byte;
            data.Set(readerName);
            message.DataElements.Add(data);
            ProtocolData dataCommand = new ProtocolData();
            dataCommand.Tag = ProtocolDataTag.Byte;
            dataCommand.Set(command);
            message.DataElements.Add(dataCommand);
            ProtocolMessage result = ExchangeMessage(message);
            byte[] response = new byte[0];
            if (result.MessageId == MessageID.Success)
            {
                var dataElements = result.DataElements.Where(x => x.Tag == ProtocolDataTag.Byte);
                if (dataElements != null && dataElements.Count() > 0)
                {
                    response = new byte[dataElements.ToArray()[0].Value.Length];
                    dataElements.ToArray()[0].Value.CopyTo(response, 0);
                }
            }
            return response;
        }

        /// <summary>
        /// 检测是否卡在读卡器中
        /// </summary>
        public virtual bool CardPresent()
        {

            // The first call sends the detection request. A Success reply marks the request as
            // pending, so later calls only poll CardDetected, while a DetectorLongDistance reply
            // already carries the result and sets CardDetected at once. Any other reply returns
            // false and leaves nothing pending, so the next call resends the request.
            if (DetectorMessageSent == false)
            {
                ProtocolMessage message = new ProtocolMessage();
                ProtocolData data = new ProtocolData();
                message.MessageId = MessageID.DetectorLongDistance;
                data.Tag = ProtocolDataTag.Byte;
                data.Set(readerName);
                message.DataElements.Add(data);

                var result = ExchangeMessage(message);
                if (result.MessageId == MessageID.Success)
                {
                    DetectorMessageSent = true;
                }
                else if (result.MessageId == MessageID.DetectorLongDistance)
                {
                    //Recieved the Detector result. It may be out of sequence.
                    CardDetected = true;
                }
                else
                {
                    return false;
                }
            }

            // Consuming a detection resets both flags, so each detection answers true once and the
            // next call starts a new request. The lock keeps this from interleaving with
            // CommandHandler setting CardDetected.
            lock (MessageLock)
            {
                if (CardDetected == true)
                {
                    CardDetected = false;
                    DetectorMessageSent = false;
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// The Command handler passed to the async read mode. It is called in the async part.
        /// </summary>
        /// <param name="command">The Command.</param>
        /// <returns>if not null, the data is sent back to caller</returns>
        static ProtocolMessage CommandHandler(ProtocolMessage command)
        {
            // A pushed DetectorLongDistance message counts as a detection only if it carries an
            // element tagged with that same value, and it then sets CardDetected for the next
            // CardPresent call. Returning null sends nothing back to the shell.
            if (command.MessageId == MessageID.DetectorLongDistance)
            {
                //The error response of the server to the detection.
                //So the event should be invoked.
                var responseData = command.DataElements.Where(x => x.Tag == MessageID.DetectorLongDistance);
                if (responseData != null && responseData.Count() > 0)
                {
                    lock (MessageLock)
                    {
                        CardDetected = true;
                    }
                }
            }
            else if (command.MessageId == MessageID.Success)
            {
                var responseData = command.DataElements.Where(x => x.Tag == MessageID.DetectorLongDistance);
                if (responseData != null && responseData.Count() > 0)
                {
                    string handler = responseData.ToString();
                }
            }
            return null;
        }
        /// <summary>
        /// Opens the reader.
        /// </summary>
        public void Open()
        {
            // IsOpen mirrors the shell's answer. Because ExchangeMessage turns connection failures
            // into an InvalidData reply, an unreachable shell leaves IsOpen false.
            ProtocolMessage message = new ProtocolMessage();
            message.MessageId = MessageID.EmulatorOpenReader;
            ProtocolData data = new ProtocolData();
            data.Tag = ProtocolDataTag.Byte;
            data.Set(readerName);
            message.DataElements.Add(data);
            ProtocolMessage result = ExchangeMessage(message);
            if (result.MessageId == MessageID.Success)
            {
                IsOpen = true;
            }
            else
            {
                IsOpen = false;
            }
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Only closes the reader on the shell; the static TCP clients stay in place for other
        /// instances.
        /// </summary>
        public void Dispose()
        {
            Close();
        }

        #endregion
        /// <summary>
        /// Active request/reply connection shared by all instances, created on the first
        /// ExchangeMessage call.
        /// </summary>
        private static EmulatorTCPClient emulatorTCPClient = null;
        /// <summary>
        /// Passive connection on which the shell pushes messages; each successful constructor call
        /// overwrites it.
        /// </summary>
        private static EmulatorTCPClient SmartcardTCPClient = null;
    }
}

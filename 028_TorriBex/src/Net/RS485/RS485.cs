/*
 * Implements a framed, CRC-checked protocol between a master and addressed devices over an RS485
 * byte stream that a subclass supplies through the protected stream field. Outgoing messages are
 * serialized by RalleTix2Writer, cut into chunks of at most 512 bytes and sent as DLE-escaped
 * frames by SendFrame, and each chunk is repeated until WaitForAckOrNak sees an ACK.
 * ReceiveMessage runs the matching state machine on the device side, collecting the chunks
 * addressed to one device until the final frame, and it also answers polls and status queries.
 * PollDevices with WaitForPollResponse gathers the addresses that devices send back after a poll,
 * and QueryDevice pairs a status query with ReceiveMessage. All output goes through the
 * overridable SendBuffer, and every method reads the same stream with nothing here serializing
 * access to it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using TorriBex.Cryptography;
using TorriBex.Messaging;
using TorriBex.Messaging.RalleTix2;

namespace TorriBex.Net.RS485
{
    /// <summary>
    /// Provides methods for communication with devices on an RS485 bus.
    /// </summary>
    public abstract class RS485
    {
        /// <summary>
        /// Four-byte marker that begins every frame, ACK, NAK, EOT and poll request; the readers
        /// match it one byte at a time and only then interpret the control bytes that follow it.
        /// </summary>
        private static byte[] SyncWord = new byte[] { 0xFE, 0x96, 0x3D, 0xC2 };
        /// <summary>
        /// Byte stream for all reads and writes, assigned by a subclass before any send or receive;
        /// a ReadByte that throws or returns a negative value is treated everywhere as no byte
        /// available yet.
        /// </summary>
        protected Stream stream;

        /// <summary>
        /// RS485 control characters
        /// </summary>
        public enum ControlChars : byte
        {
            /// <summary>
            /// Values follow the ASCII control codes: SOH 1, STX 2, ETX 3, EOT 4, ENQ 5, ACK 6, DLE
            /// 0x10, NAK 0x15, SYN 0x16, ETB 0x17. Inside a frame body DLE is the escape that
            /// precedes each control code.
            /// </summary>
            SOH = 1,
            STX,
            ETX,
            EOT,
            ENQ,
            ACK,
            DLE = 0x10,
            NAK = 0x15,
            SYN,
            ETB
        }

        /// <summary>
        /// Maximum amount of data that will be sent in a single frame.
        /// </summary>
        private const Int32 MaxPayloadSize = 512;

        /// <summary>
        /// Initializes a new instance of the RS485 class.
        /// </summary>
        public RS485()
        {
        }

        /// <summary>
        /// Sends a device message to a device with a specific RS485 address.
        /// </summary>
        /// <param name="message">Device message to send.</param>
        /// <param name="address">RS485 address of the destination device.</param>
        /// <param name="timeout">Maximum time, in milliseconds, to wait for an ACK/NAK response.</param>
        /// <exception cref="TimeoutException">Thrown when the destination device fails to respond in the requested amount of time.</exception>
        public virtual void SendMessage(ProtocolMessage message, Byte[] address, int timeout)
        {
            CRC16 crc = new CRC16();
            // Counts failed attempts across the whole message, not per chunk; only timeouts raise
            // it, so the third timeout throws TimeoutException.
            var tries = 0;
            byte[] data = new byte[0];
            using (var ms = new MemoryStream())
            {
                // The whole message is serialized first so it can be cut into frames of known
                // length.
                RalleTix2Writer.Write(ms, message);
                data = ms.ToArray();
            }
            // i advances only after an ACK, so a NAK or timeout resends the same chunk. Example:
            // 1200 bytes go out as 512, 512 and 176; only the third has data.Length - i == length,
            // so it alone ends with ETX instead of ETB.
            for (int i = 0; i < data.Length; )
            {
                int length = data.Length - i > MaxPayloadSize ? MaxPayloadSize : data.Length - i;
                SendFrame(address, data, i, length, (data.Length - i == length));
                int result = -1;
                try
                {
                    // Any exception from the wait is swallowed and leaves result at -1, so it
                    // counts like a timeout.
                    result = WaitForAckOrNak(timeout);
                }
                catch { }
                // 1 is ACK, 0 is NAK and -1 is timeout or read failure; a NAK resends the chunk
                // without raising tries.
                if (result == 1)
                {
                    i += length;
                }
                else if (result == -1)
                {
                    tries++;
                    if (tries > 2)
                    {
                        throw new TimeoutException();
                    }
                }
            }
        }

        /// <summary>
        /// Waits for a device message from the RS485 bus.
        /// </summary>
        /// <param name="address">RS485 address to receive messages for.</param>
        /// <param name="timeout">Maximum time, in milliseconds, to wait for a message.</param>
        public virtual byte[] ReceiveMessage(byte[] address, int timeout)
        {
            // state: 0 sync search, 1 expect DLE, 2 frame type after DLE, 3 address length, 4
            // address bytes, 5 escaped data, 6 checksum high byte, 7 checksum low byte and
            // verification.
            int state = 0;
            int octet = -1;
            int chars = 0;
            int payloadSize = 0;
            int payloadPosition = 0;
            ushort checksum = 0;
            var crc = new CRC16();
            bool escape = false;
            bool payload = false;
            bool last = false;
            // getstatus marks a frame that ends in DLE ENQ, a status query, rather than a data
            // frame; last marks DLE ETX, the final frame of a message.
            bool getstatus = false;
            bool done = false;
            List<byte> payloadBuffer = new List<byte>();
            // frameBuffer keeps the payloads of every accepted frame until the ETX frame arrives;
            // payloadBuffer holds only the current frame and is cleared at each complete sync
            // word.
            List<byte> frameBuffer = new List<byte>();
            byte[] currentAddress = null;
            byte[] result = null;
            // start is moved on each matching sync byte, so the timeout counts from the latest
            // frame start; lastIn tracks the last byte of any kind for the 1000 ms inactivity
            // check.
            DateTime start = DateTime.Now;
            DateTime lastIn = DateTime.Now;

            while (!done)
            {
                try
                {
                    octet = stream.ReadByte();
                }
                catch
                {
                    octet = -1;
                }
                if (octet >= 0)
                {
                    lastIn = DateTime.Now;
                    switch (state)
                    {
                        case 0: //find sync word
                            // A mismatching byte resets the count to zero, so all four sync bytes
                            // must arrive in a row.
                            if (octet == SyncWord[chars])
                            {
                                chars++;
                                start = DateTime.Now;
                                if (chars == SyncWord.Length)
                                {
                                    escape = false;
                                    payload = false;
                                    last = false;
                                    getstatus = false;
                                    currentAddress = null;
                                    payloadBuffer.Clear();
                                    // CRC16.Done is called here with its result discarded before
                                    // the new frame's bytes are fed in; the value compared later
                                    // is the one Done returns at state 7.
                                    crc.Done();
                                    // Once a frame has started, the caller's timeout is replaced
                                    // by 30000 ms for the rest of this call, including later
                                    // frames.
                                    timeout = 30000;
                                    state = 1;
                                }
                            }
                            else
                            {
                                chars = 0;
                            }
                            break;
                        case 1: //control char
                            if (octet == (byte)ControlChars.DLE)
                            {
                                state = 2;
                            }
                            else
                            {
                                // Anything other than DLE right after the sync word ends the call
                                // with a null result.
                                done = true;
                            }
                            break;
                        case 2:
                            if (octet == (byte)ControlChars.SOH)
                            {
                                state = 3;
                            }
                            else if (octet == (byte)ControlChars.STX)
                            {
                                // STX without an SOH header leaves currentAddress null, so the
                                // frame can never match at state 7 and is dropped after its
                                // checksum.
                                state = 5;
                                payload = true;
                            }
                            else if (octet == (byte)ControlChars.ENQ)
                            {
                                // ENQ right after DLE is a poll request: wait a random 0 to 249
                                // ms, read and discard input until ReadByte returns a negative
                                // value, answer with this device's address and end with a null
                                // result. An exception from that drain is not caught here.
                                Random seed = new Random();
                                Thread.Sleep(seed.Next(250));
                                while (stream.ReadByte() >= 0) { }
                                SendAddress(address);
                                done = true;
                            }
                            else if (octet == (byte)ControlChars.EOT)
                            {
                                // EOT, sent by a device with nothing to report, ends the call with
                                // a null result, which QueryDevice passes on.
                                done = true;
                            }
                            else
                            {
                                done = true;
                            }
                            break;
                        case 3: //payload size
                            // The length is one byte, so an address is 0 to 255 bytes; the length
                            // and each address byte go into the CRC. A length of 0 goes straight
                            // to data with an empty address.
                            payloadSize = (int)(octet);
                            currentAddress = new byte[payloadSize];
                            crc.PutByte((byte)octet);
                            payloadPosition = 0;
                            state = payloadSize > 0 ? 4 : 5;
                            break;
                        case 4: //address
                            currentAddress[payloadPosition++] = (byte)octet;
                            crc.PutByte((byte)octet);
                            if (payloadPosition >= payloadSize)
                            {
                                state = 5;
                            }
                            break;
                        // Payload bytes enter the buffer and the CRC unescaped, so DLE DLE yields
                        // one 0x10. Bytes before DLE STX are ignored because payload is still
                        // false.
                        case 5: //data
                            if (escape)
                            {
                                // After DLE: STX starts the payload, ETX ends the last frame, ETB
                                // ends an intermediate frame and ENQ ends a status query; any
                                // other byte, including a second DLE, is taken as data when
                                // payload is set.
                                if (octet == (byte)ControlChars.STX)
                                {
                                    payload = true;
                                }
                                else if (octet == (byte)ControlChars.ETX)
                                {
                                    last = true;
                                    state = 6;
                                }
                                else if (octet == (byte)ControlChars.ETB)
                                {
                                    state = 6;
                                }
                                else if (octet == (byte)ControlChars.ENQ) //device status query
                                {
                                    getstatus = true;
                                    state = 6;
                                }
                                else if (payload)
                                {
                                    payloadBuffer.Add((byte)octet);
                                    crc.PutByte((byte)octet);
                                }
                                escape = false;
                                break;
                            }
                            if (octet == (byte)ControlChars.DLE)
                            {
                                escape = true;
                                break;
                            }
                            if (payload)
                            {
                                payloadBuffer.Add((byte)octet);
                                crc.PutByte((byte)octet);
                            }
                            break;
                        case 6:
                            // The checksum arrives high byte first: bytes 0x12 then 0x34 give 0x12
                            // * 256 + 0x34 = 0x1234.
                            checksum = (ushort)((byte)octet * 256);
                            state = 7;
                            break;
                        case 7:
                            checksum += (ushort)((byte)octet);


                            // Frames for other addresses are dropped without ACK or NAK, leaving
                            // the reply to the addressed device.
                            if (currentAddress != null && address.SequenceEqual(currentAddress))
                            {
                                ushort generated = crc.Done();
                                if (checksum == generated)
                                {
                                    // A verified status query is answered by
                                    // SendDeviceQueryResponse instead of an ACK, and the parser
                                    // then goes back to sync search within the same call.
                                    if (getstatus)
                                    {
                                        SendDeviceQueryResponse(address);
                                        state = 0;
                                        chars = 0;
                                        escape = false;
                                        payload = false;
                                        last = false;
                                        getstatus = false;
                                        currentAddress = null;
                                        break;
                                    }
                                    else
                                    {
                                        // Only a matching checksum adds the frame's payload to
                                        // frameBuffer and acknowledges it.
                                        frameBuffer.AddRange(payloadBuffer);
                                        SendAck();
                                    }
                                    if (last)
                                    {
                                        // The ETX frame returns the payloads of all accepted
                                        // frames, joined in arrival order.
                                        result = frameBuffer.ToArray();
                                        done = true;
                                        break;
                                    }
                                    else
                                    {
                                        state = 0;
                                        chars = 0;
                                        escape = false;
                                        payload = false;
                                        last = false;
                                        getstatus = false;
                                        currentAddress = null;
                                        break;
                                    }
                                }
                                else
                                {
                                    // A bad checksum on a frame for this address gets a NAK, which
                                    // makes SendMessage resend that chunk.
                                    SendNak();
                                    state = 0;
                                    chars = 0;
                                    escape = false;
                                    payload = false;
                                    last = false;
                                    getstatus = false;
                                    currentAddress = null;
                                }
                                break;
                            }
                            else
                            {
                                //too busy sending to another device
                                state = 0;
                                chars = 0;
                                escape = false;
                                payload = false;
                                last = false;
                                getstatus = false;
                                currentAddress = null;
                                break;
                            }
                        default:
                            state = 0;
                            chars = 0;
                            escape = false;
                            payload = false;
                            last = false;
                            getstatus = false;
                            currentAddress = null;
                            break;
                    }
                }
                // If a payload for this address has begun and no byte has come for over 1000 ms,
                // the device sends a NAK and restarts sync search; start is not reset, so the
                // overall timeout keeps running.
                if (DateTime.Now - lastIn > TimeSpan.FromMilliseconds(1000))
                {
                    if (payload)
                    {
                        if (currentAddress != null && address.SequenceEqual(currentAddress))
                        {
                            SendNak();
                            state = 0;
                            chars = 0;
                            escape = false;
                            payload = false;
                            last = false;
                            getstatus = false;
                            currentAddress = null;
                        }
                    }
                }
                // The overall deadline; when it passes, result stays null unless an ETX frame has
                // completed.
                if (DateTime.Now - start > TimeSpan.FromMilliseconds(timeout))
                {
                    done = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Sends a status query to one address and returns the reply: the joined payloads of the
        /// message the device sends back, or null on EOT or timeout.
        /// </summary>
        public virtual byte[] QueryDevice(byte[] address, int timeout)
        {
            SendDeviceQuery(address, timeout);
            return ReceiveMessage(address, timeout);
        }

        /// <summary>
        /// Returns 1 for ACK, 0 for NAK and -1 once the timeout, counted from the start of the
        /// call, runs out. After a complete sync word the next byte must be ACK or NAK; any other
        /// byte restarts the sync search.
        /// </summary>
        private int WaitForAckOrNak(int timeout)
        {
            DateTime start = DateTime.Now;
            int state = 0;
            int index = 0;
            do
            {
                int octet;
                try
                {
                    octet = stream.ReadByte();
                }
                catch
                {
                    octet = -1;
                }
                if (octet >= 0)
                {
                    switch (state)
                    {
                        case 0:
                            if (octet == SyncWord[index])
                            {
                                index++;
                                if (index == SyncWord.Length)
                                {
                                    state = 1;
                                }
                            }
                            else
                            {
                                index = 0;
                            }
                            break;
                        case 1:
                            if (octet == (byte)ControlChars.ACK)
                            {
                                return 1;
                            }
                            if (octet == (byte)ControlChars.NAK)
                            {
                                return 0;
                            }
                            index = 0;
                            state = 0;
                            break;
                    }
                }
            } while (DateTime.Now - start <= TimeSpan.FromMilliseconds(timeout));
            return -1;
        }

        /// <summary>
        /// Builds the sync word, DLE SOH, the address length and address, then DLE ENQ and the CRC
        /// over the length and address bytes, high byte first. A null address is sent as length 0.
        /// Example: checksum 4660 gives bytes 4660 / 256 = 18 and 4660 % 256 = 52.
        /// </summary>
        private void SendDeviceQuery(byte[] address, int timeout)
        {
            var msg = new List<byte>();
            var crc = new CRC16();

            msg.AddRange(SyncWord);
            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.SOH);
            if (address == null)
            {
                msg.Add(0);
                crc.PutByte(0);
            }
            else
            {
                msg.Add((byte)address.Length);
                crc.PutByte((byte)address.Length);
                msg.AddRange(address);
                crc.PutBytes(address, 0, address.Length);
            }

            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.ENQ);
            var checksum = crc.Done();
            msg.Add((byte)(checksum / 256));
            msg.Add((byte)(checksum % 256));
            SendBuffer(msg.ToArray(), 0, msg.Count);
        }

        /// <summary>
        /// Answers a status query with the first MSG_*.SND file in the storage folder, or with EOT
        /// when there is none. The file is parsed and sent with a 10 s ACK timeout, so a
        /// TimeoutException escapes to the caller; replies are then awaited through 5 s
        /// ReceiveMessage calls until one arrives or 10 s pass.
        /// </summary>
        private void SendDeviceQueryResponse(byte[] address)
        {
            var files = Directory.GetFiles("\\Storage Card\\", "MSG_*.SND");
            if (files.Length > 0)
            {
                ProtocolMessage message;
                using (var fs = new FileStream(files[0], FileMode.Open))
                {
                    message = RalleTix2Parser.Parse(fs);
                    fs.Close();
                }

                SendMessage(message, address, 10000);

                var start = DateTime.Now;
                var done = false;

                while (!done)
                {
                    var data = ReceiveMessage(address, 5000);

                    if (data != null && data.Length > 0)
                    {
                        // store the response
                        var resp = files[0].Replace(".SND", ".RC_");
                        // The reply is written under the .RC_ name and renamed to .RCV only after
                        // it is closed, so the .RCV name appears once the data is fully written;
                        // e.g. MSG_7.SND yields MSG_7.RC_ and then MSG_7.RCV.
                        var final = files[0].Replace(".SND", ".RCV");
                        using (var fs = new FileStream(resp, FileMode.Create))
                        {
                            fs.Write(data, 0, data.Length);
                            fs.Close();
                        }
                        File.Move(resp, final);
                        try
                        {
                            // The .SND file is removed so the next query does not pick it again; a
                            // failed delete is ignored.
                            File.Delete(files[0]);
                        }
                        catch { }
                        done = true;
                    }

                    if (DateTime.Now - start >= TimeSpan.FromMilliseconds(10000))
                    {
                        done = true;
                    }
                }
            }
            else
            {
                SendEot();
            }
        }

        /// <summary>
        /// Sends one poll request and collects each address reply for 5000 ms from the first
        /// attempt. A checksum failure in WaitForPollResponse throws, which clears the list and
        /// sends a new poll; start is not reset, so a retry only uses what is left of the 5000 ms.
        /// Replies are not deduplicated.
        /// </summary>
        public virtual List<byte[]> PollDevices()
        {
            byte[] data = null;
            List<byte[]> devices = new List<byte[]>();
            DateTime start = DateTime.Now;
            bool attempted = false;
            while (!attempted)
            {
                devices.Clear();
                SendPollRequest();
                attempted = true;
                try
                {
                    while (DateTime.Now - start < TimeSpan.FromMilliseconds(5000))
                    {
                        // Each call has its own 5000 ms limit, so a call begun near the end can
                        // stretch the total beyond 5000 ms; a null return is just a timeout.
                        data = WaitForPollResponse(5000);
                        if (data != null)
                        {
                            devices.Add(data);
                        }
                    }
                }
                catch
                {
                    attempted = false;
                }
            }
            return devices;
        }

        /// <summary>
        /// Reads one address reply of the form sync, DLE STX, DLE-escaped address bytes, DLE ETX,
        /// CRC high and low, as SendAddress builds it, and returns the address bytes. Returns null
        /// on timeout or when the frame does not start with DLE STX, and throws on a checksum
        /// mismatch.
        /// </summary>
        private byte[] WaitForPollResponse(int timeout)
        {
            int state = 0;
            int octet = -1;
            int index = 0;
            ushort checksum = 0;
            CRC16 crc = new CRC16();
            bool escape = false;
            bool payload = false;
            bool done = false;
            List<byte> payloadBuffer = new List<byte>();
            List<byte> frameBuffer = new List<byte>();
            byte[] result = null;
            DateTime start = DateTime.Now;
            while (!done)
            {
                try
                {
                    octet = stream.ReadByte();
                }
                catch
                {
                    octet = -1;
                }
                if (octet >= 0)
                {
                    switch (state)
                    {
                        case 0: //find sync word
                            if (octet == SyncWord[index])
                            {
                                index++;
                                start = DateTime.Now;
                                if (index == SyncWord.Length)
                                {
                                    escape = false;
                                    payload = false;
                                    state = 1;
                                }
                            }
                            else
                            {
                                index = 0;
                            }
                            break;
                        case 1: //control char
                            if (octet == (byte)ControlChars.DLE)
                            {
                                state = 2;
                            }
                            else
                            {
                                done = true;
                            }
                            break;
                        case 2:
                            if (octet == (byte)ControlChars.STX)
                            {
                                state = 3;
                                payload = true;
                            }
                            else
                            {
                                done = true;
                            }
                            break;
                        case 3:
                            // Only STX and ETX are recognized after DLE here; other escaped bytes
                            // are kept as data.
                            if (escape)
                            {
                                if (octet == (byte)ControlChars.STX)
                                {
                                    payload = true;
                                }
                                else if (octet == (byte)ControlChars.ETX)
                                {
                                    state = 4;
                                }
                                else if (payload)
                                {
                                    payloadBuffer.Add((byte)octet);
                                    crc.PutByte((byte)octet);
                                }
                                escape = false;
                                break;
                            }
                            if (octet == (byte)ControlChars.DLE)
                            {
                                escape = true;
                                break;
                            }
                            if (payload)
                            {
                                payloadBuffer.Add((byte)octet);
                                crc.PutByte((byte)octet);
                            }
                            break;
                        case 4:
                            checksum = (ushort)((byte)octet * 256);
                            state = 5;
                            break;
                        case 5:
                            checksum += (ushort)((byte)octet);
                            var generated = crc.Done();
                            if (checksum == generated)
                            {
                                frameBuffer.AddRange(payloadBuffer);
                                result = frameBuffer.ToArray();
                                done = true;
                            }
                            else
                            {
                                // This exception is what makes PollDevices clear its list and poll
                                // again.
                                throw new Exception();
                            }
                            payloadBuffer.Clear();
                            break;
                        default:
                            state = 0;
                            break;
                    }
                }
                if (DateTime.Now - start > TimeSpan.FromMilliseconds(timeout))
                {
                    done = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Builds one data frame: the sync word, DLE SOH, address length and address, DLE STX, the
        /// chunk with every 0x10 doubled, DLE with ETX for the last chunk or ETB otherwise, and the
        /// CRC. The CRC covers the length byte, the address and the unescaped chunk, matching what
        /// ReceiveMessage feeds into its own CRC.
        /// </summary>
        private void SendFrame(byte[] address, byte[] data, int offset, int length, bool lastFrame)
        {
            List<byte> msg = new List<byte>();
            CRC16 crc = new CRC16();

            msg.AddRange(SyncWord);
            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.SOH);
            if (address == null)
            {
                msg.Add(0);
                crc.PutByte(0);
            }
            else
            {
                msg.Add((byte)address.Length);
                crc.PutByte((byte)address.Length);
                msg.AddRange(address);
                crc.PutBytes(address, 0, address.Length);
            }

            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.STX);
            // Example: chunk bytes 0x41 0x10 0x42 go out as 0x41 0x10 0x10 0x42, while the CRC
            // sees only 0x41 0x10 0x42.
            for (int i = offset; i < length + offset; i++)
            {
                if (data[i] == (byte)ControlChars.DLE)
                {
                    msg.Add((byte)ControlChars.DLE);
                }
                msg.Add(data[i]);
                crc.PutByte(data[i]);
            }
            msg.Add((byte)ControlChars.DLE);
            msg.Add(lastFrame ? (byte)ControlChars.ETX : (byte)ControlChars.ETB);
            ushort checksum = crc.Done();
            msg.Add((byte)(checksum / 256));
            msg.Add((byte)(checksum % 256));
            msg.ToArray();
            SendBuffer(msg.ToArray(), 0, msg.Count);
        }

        /// <summary>
        /// ACK and NAK are the bare sync word plus one byte with no DLE, the form WaitForAckOrNak
        /// expects.
        /// </summary>
        private void SendAck()
        {
            var msg = new List<byte>();
            msg.AddRange(SyncWord);
            msg.Add((byte)ControlChars.ACK);
            SendBuffer(msg.ToArray(), 0, msg.Count);
        }

        private void SendNak()
        {
            var msg = new List<byte>();
            msg.AddRange(SyncWord);
            msg.Add((byte)ControlChars.NAK);
            SendBuffer(msg.ToArray(), 0, msg.Count);
        }

        /// <summary>
        /// Sent in place of a message when a status query finds no file to send.
        /// </summary>
        private void SendEot()
        {
            var msg = new List<byte>();
            msg.AddRange(SyncWord);
            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.EOT);
            SendBuffer(msg.ToArray(), 0, msg.Count);
        }

        /// <summary>
        /// A poll request carries no address, so each device waiting in ReceiveMessage answers it
        /// with SendAddress.
        /// </summary>
        private void SendPollRequest()
        {
            var msg = new List<byte>();
            msg.AddRange(SyncWord);
            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.ENQ);
            SendBuffer(msg.ToArray(), 0, msg.Count);
        }

        /// <summary>
        /// The reply to a poll: the address is the escaped payload and the CRC covers only the
        /// address bytes, as WaitForPollResponse checks.
        /// </summary>
        private void SendAddress(byte[] address)
        {
            var msg = new List<byte>();
            var crc = new CRC16();
            msg.AddRange(SyncWord);
            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.STX);
            foreach (var b in address)
            {
                if (b == (byte)ControlChars.DLE)
                {
                    msg.Add((byte)ControlChars.DLE);
                }
                msg.Add(b);
                crc.PutByte(b);
            }
            msg.Add((byte)ControlChars.DLE);
            msg.Add((byte)ControlChars.ETX);
            ushort checksum = crc.Done();
            msg.Add((byte)(checksum / 256));
            msg.Add((byte)(checksum % 256));
            SendBuffer(msg.ToArray(), 0, msg.Count);
        }

        /// <summary>
        /// Every transmission is preceded by a 150 ms pause and written in pieces of at most 16
        /// bytes; e.g. 40 bytes go out as 16, 16 and 8. Subclasses can override it to prepare the
        /// port first.
        /// </summary>
        protected virtual void SendBuffer(byte[] buffer, int offset, int count)
        {
            Thread.Sleep(150);
            for (var i = 0; i < count;)
            {
                var length = Math.Min(count - i, 16);
                stream.Write(buffer, i, length);
                i += length;
            }
        }
    }
}

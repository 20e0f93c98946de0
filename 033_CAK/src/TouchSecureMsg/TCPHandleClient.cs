/*
 * Serves the PIV certificate exchange over TCP: it reads one protobuf PivCardAuthenticationRequest
 * from a client, has Util check the certificate it carries, writes back a
 * PivCardAuthenticationResponse and closes the socket. handleCertRequest runs on the caller's
 * thread and polls the stream with an idle timeout. It checks the certificate through the database
 * overload of Util.validate and reports the outcome through its ref parameters. startClient
 * instead runs OLD_handleCertRequest on a new thread, which uses blocking reads and the
 * database-free validate. Util unpacks the TLV, gunzips the certificate when flagged, parses it
 * and extracts fascn bytes from the subject serial number or a subject alternative name. On an
 * exception both handlers try to answer INVALID before closing.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using CAK;

namespace TouchSecureMsg
{
    public class TCPHandleClient
    {
        /// <summary>
        /// Stores the socket that handleCertRequest reads from, and the flag that makes
        /// Util.validate answer VALID without a database lookup.
        /// </summary>
        public TCPHandleClient(TcpClient sckClient, Boolean alwaysReturnValidCertStatus)
        {
            this.clientSocket = sckClient;
            fAlwaysReturnValidCertStatus = alwaysReturnValidCertStatus;
        }

        /// <summary>
        /// Replaces the socket given to the constructor and returns at once; the new thread then
        /// reads, answers and closes that socket.
        /// </summary>
        public void startClient(TcpClient inClientSocket, string clineNo)
        {
            this.clientSocket = inClientSocket;
            this.clNo = clineNo;
            Thread ctThread = new Thread(OLD_handleCertRequest);
            ctThread.Start();
        }

        /// <summary>
        /// Every ref output is reset first, so on an early failure a caller sees null fascn, host
        /// user id -1 and UNDEFINED status. Returns true only when a request was parsed, validated
        /// and answered with no database error. strReaderStatus is filled only after a successful
        /// reply, so it stays empty when the exception path returns false.
        /// </summary>
        public Boolean handleCertRequest(VelocityCertCheck.CDb objDb, ref String strReaderStatus, ref Byte[] bFascn, 
                ref Boolean fCertFoundInVelocity, ref VelocityCertCheck.CertCheck.enCertStatus eVelocityStatus, 
                ref long lngHostUserId, ref String strFirstName, ref String strLastName, ref String strError )
        {
            // Each read is capped at this buffer or at the socket's receive buffer size, whichever
            // is smaller; a request may arrive over several reads.
            Byte[] bytesFrom = new byte[10025];
            Byte[] sendBytes = new Byte[0];

            const int intMessageTimeoutSeconds = 30;
            DateTime dtLastMessageRecvd = DateTime.Now;

            strError = "";
            strReaderStatus = "";
            bFascn = null;
            fCertFoundInVelocity = false;
            eVelocityStatus = VelocityCertCheck.CertCheck.enCertStatus.UNDEFINED;
            lngHostUserId = -1;
            strFirstName = "";
            strLastName = "";

            MemoryStream memoryStreamRequest = new MemoryStream();
            PivCardAuthenticationRequest cardRequest = null;
            NetworkStream networkStreamReader = clientSocket.GetStream();

            try
            {
                while (true)
                {
                    // Polls DataAvailable instead of blocking in Read, so the loop can notice when
                    // the peer stops sending.
                    if (networkStreamReader.DataAvailable)
                    {
                        int bytesRead = networkStreamReader.Read(bytesFrom, 0, Math.Min(bytesFrom.Length, clientSocket.ReceiveBufferSize));
                        // Read returns 0 when the peer has closed its side; the exception goes to
                        // the catch block, which still tries to answer INVALID.
                        if (bytesRead == 0) { throw new Exception("Socket was closed"); }
                        // Each new chunk is appended at the end, then the stream is rewound and
                        // everything received so far is parsed. A parse exception is taken as an
                        // incomplete message, and the loop keeps reading.
                        memoryStreamRequest.Seek(0, SeekOrigin.End);
                        memoryStreamRequest.Write(bytesFrom, 0, bytesRead);

                        // Resets the clock on every chunk, so the limit measures silence between
                        // chunks, not the time for the whole request.
                        dtLastMessageRecvd = DateTime.Now;

                        memoryStreamRequest.Seek(0, SeekOrigin.Begin);
                        try
                        {
                            cardRequest = ProtoBuf.Serializer.Deserialize<PivCardAuthenticationRequest>(memoryStreamRequest);
                            break;
                        }
                        catch (Exception) { }
                    }
                    else
                    {
                        Thread.Sleep(100);

                        // Checks the time since the last chunk against the 30-second limit; the
                        // exception sends the INVALID answer through the catch block.
                        TimeSpan ts = DateTime.Now.Subtract(dtLastMessageRecvd);
                        if (ts.Seconds > intMessageTimeoutSeconds)
                        {
                            throw new Exception("Message timeout; more than " + intMessageTimeoutSeconds.ToString() + " seconds have elapsed since data was received from the remote client");
                        }
                    }
                }

                // Receives the database error text; Util.validate empties it first and fills it
                // only when ValidateVelocityCert fails.
                String strTemp = "";
                // Exceptions from unpacking or parsing the certificate, or from reading the fascn
                // of a VALID certificate, leave validate and end in the catch block below.
                CAK.PivCardAuthenticationResponse authenticationResponse = Util.validate(cardRequest, objDb, fAlwaysReturnValidCertStatus,
                            ref fCertFoundInVelocity, ref eVelocityStatus, ref lngHostUserId, ref strFirstName, ref strLastName, ref strTemp);

                // Taken from the response; it is null when the fascn could not be read, and empty
                // when the certificate holds none.
                bFascn = authenticationResponse.fascn;

                // A fresh stream is used so the serialized reply holds only the response bytes,
                // not the request bytes received earlier.
                memoryStreamRequest = new MemoryStream();
                ProtoBuf.Serializer.Serialize<CAK.PivCardAuthenticationResponse>(memoryStreamRequest, authenticationResponse);
                sendBytes = memoryStreamRequest.ToArray();
                networkStreamReader.Write(sendBytes, 0, sendBytes.Length);
                networkStreamReader.Flush();
                // One request per connection: the socket is closed right after the reply is
                // flushed.
                clientSocket.Close();

                strReaderStatus = authenticationResponse.certificateStatus.ToString();

                // A database error still leaves a reply sent, INVALID because validate treats the
                // error as not valid, but the method returns false with the error text.
                if( strTemp != "" ) { strError = strTemp; return false; }
                else { return true; }

            }
            catch (Exception ex)
            {
                strError = "Exception: " + ex.Message;
                // b records whether the INVALID reply reached the stream; if serializing or
                // writing failed, a zero-length write and flush are tried before closing.
                Boolean b = false;

                try
                {
                    // No fascn is attached on this path, so the client receives only the status.
                    CAK.PivCardAuthenticationResponse authenticationResponse = new PivCardAuthenticationResponse();
                    authenticationResponse.certificateStatus = CertificateStatus.INVALID;
                    memoryStreamRequest = new MemoryStream();
                    ProtoBuf.Serializer.Serialize<CAK.PivCardAuthenticationResponse>(memoryStreamRequest, authenticationResponse);
                    sendBytes = memoryStreamRequest.ToArray();
                    networkStreamReader.Write(sendBytes, 0, sendBytes.Length);
                    networkStreamReader.Flush();
                    b = true;
                }
                catch (Exception) { }

                if (!b)
                {
                    networkStreamReader.Write(sendBytes, 0, 0);
                    networkStreamReader.Flush();
                }
                clientSocket.Close();
                return false;
            }
        }

        /// <summary>
        /// Thread body started by startClient. It blocks in Read until a full request parses,
        /// checks it with the database-free Util.validate, writes the reply and logs the status to
        /// the console.
        /// </summary>
        void OLD_handleCertRequest()
        {
            Byte[] bytesFrom = new byte[10025];
            Byte[] sendBytes = new Byte[0];

            MemoryStream memoryStreamRequest = new MemoryStream();
            PivCardAuthenticationRequest cardRequest = null;
            NetworkStream networkStreamReader = clientSocket.GetStream();

            try
            {
                // Receive request from client
                while (true)
                {
                    // Blocking read: unlike handleCertRequest there is no idle timeout, so a
                    // silent peer holds this thread until the socket closes or fails.
                    int bytesRead = networkStreamReader.Read(bytesFrom, 0, Math.Min(bytesFrom.Length, clientSocket.ReceiveBufferSize));
                    if (bytesRead == 0) { throw new Exception("Socket was closed"); }
                    memoryStreamRequest.Seek(0, SeekOrigin.End);
                    memoryStreamRequest.Write(bytesFrom, 0, bytesRead);
                    memoryStreamRequest.Seek(0, SeekOrigin.Begin);
                    try
                    {
                        cardRequest = ProtoBuf.Serializer.Deserialize<PivCardAuthenticationRequest>(memoryStreamRequest);
                        break;
                    }
                    catch (Exception) { }
                }

                // Do some validation and send certificate status back
                CAK.PivCardAuthenticationResponse authenticationResponse = Util.validate(cardRequest);
                memoryStreamRequest = new MemoryStream();
                ProtoBuf.Serializer.Serialize<CAK.PivCardAuthenticationResponse>(memoryStreamRequest, authenticationResponse);
                sendBytes = memoryStreamRequest.ToArray();
                networkStreamReader.Write(sendBytes, 0, sendBytes.Length);
                networkStreamReader.Flush();
                Console.WriteLine(" >> " + "TouchSecureMsg Certificate status " + authenticationResponse.certificateStatus);
                clientSocket.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);

                try
                {
                    // An empty answer reads as the default status, VALID, so answer INVALID as handleCertRequest does
                    CAK.PivCardAuthenticationResponse authenticationResponse = new PivCardAuthenticationResponse();
                    authenticationResponse.certificateStatus = CertificateStatus.INVALID;
                    // Serializes straight onto the network stream; if that throws, the catch below
                    // falls back to a zero-length write.
                    ProtoBuf.Serializer.Serialize<CAK.PivCardAuthenticationResponse>(networkStreamReader, authenticationResponse);
                }
                catch (Exception)
                {
                    // send 0 byte; on a connection the client has reset this throws as well
                    try { networkStreamReader.Write(sendBytes, 0, 0); }
                    catch (Exception) { }
                }
                networkStreamReader.Flush();
                clientSocket.Close();
            }
		}

        /// <summary>
        /// Set once by the constructor and passed to Util.validate, where true means VALID without
        /// any database lookup.
        /// </summary>
        private Boolean fAlwaysReturnValidCertStatus;
        private TcpClient clientSocket;
        private string clNo;
    }

    /// <summary>
    /// Certificate unpacking shared by both handlers; the two validate overloads parse the TLV the
    /// same way and differ only in how the status is chosen.
    /// </summary>
    class Util
    {
        // A PIV card's certificate object gives its length in at most two bytes, so no certificate it holds is larger
        const int maxCertificateLength = 65535;

        /// <summary>
        /// Unpacks and parses the certificate as the other overload does, so malformed input
        /// throws. The response it builds is always INVALID and carries no fascn.
        /// </summary>
        public static CAK.PivCardAuthenticationResponse validate(PivCardAuthenticationRequest request)
        {
            // pivCertificateTlv must be a single application-specific object with tag 0x13; a
            // different object type fails the cast, and a different tag throws here.
            Org.BouncyCastle.Asn1.Asn1Object asn1Object = Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(request.pivCertificateTlv);
            Org.BouncyCastle.Asn1.DerApplicationSpecific derApplicationSpecific = (Org.BouncyCastle.Asn1.DerApplicationSpecific)asn1Object;
            if (derApplicationSpecific.ApplicationTag != 0x13) // PivCertTlv 
            { throw new Exception("Invalid PivCertTlv tag " + derApplicationSpecific.ApplicationTag); }

            // Inside it are two application-specific objects in fixed order, the certificate bytes
            // and then a one-byte info field. Info value 1 means gzip and 0 means plain; any other
            // value throws.
            Org.BouncyCastle.Asn1.Asn1InputStream parser2 = new Org.BouncyCastle.Asn1.Asn1InputStream(derApplicationSpecific.GetContents());
            Org.BouncyCastle.Asn1.DerApplicationSpecific certValue = (Org.BouncyCastle.Asn1.DerApplicationSpecific)parser2.ReadObject();
            Org.BouncyCastle.Asn1.DerApplicationSpecific certInfo = (Org.BouncyCastle.Asn1.DerApplicationSpecific)parser2.ReadObject();
            if (certInfo.GetContents().Length != 1) { throw new Exception("Fixed content for certInfo must have length = 1"); }

            byte[] x509Cert = certValue.GetContents();
            if (certInfo.GetContents()[0] == 1) // gzipped
            {
                // Decompresses in 4096-byte reads and checks the total after each one. Sixteen
                // full reads give 65536 bytes, one more than maxCertificateLength, so a
                // certificate that inflates to 65536 bytes or more is rejected before it is fully
                // read.
                GZipStream gZipStream = new GZipStream(new System.IO.MemoryStream(x509Cert), CompressionMode.Decompress);
                byte[] buffer = new byte[4096];
                using (System.IO.MemoryStream memory = new System.IO.MemoryStream())
                {
                    int count = 0;
                    do
                    {
                        count = gZipStream.Read(buffer, 0, 4096);
                        if (count > 0)
                        {
                            memory.Write(buffer, 0, count);
                            if (memory.Length > maxCertificateLength) { throw new Exception("Decompressed certificate is larger than " + maxCertificateLength + " bytes"); }
                        }
                    }
                    while (count > 0);
                    x509Cert = memory.ToArray();
                }
            }
            else if (certInfo.GetContents()[0] != 0)
            {  throw new System.Exception("Unknown certInfo content = " + certInfo.GetContents()[0]); }

			Org.BouncyCastle.X509.X509CertificateParser certificateParser = new Org.BouncyCastle.X509.X509CertificateParser();
			Org.BouncyCastle.X509.X509Certificate x509Certificate = certificateParser.ReadCertificate(x509Cert);
            X509Certificate2 x509Certificate2 = new X509Certificate2(x509Cert);
            byte[] derEncodedObject = x509Certificate2.Export(X509ContentType.Cert);

            CAK.PivCardAuthenticationResponse authenticationResponse = new PivCardAuthenticationResponse();
            // Nothing here checks the certificate's signature, chain, expiry or revocation (the other validate
            // asks the Velocity database), so it is not reported VALID
            authenticationResponse.certificateStatus = CertificateStatus.INVALID;
            if (CertificateStatus.VALID == authenticationResponse.certificateStatus)
            {
			    authenticationResponse.fascn = getFasnc(x509Certificate);
            }
            return authenticationResponse;
        }

        /// <summary>
        /// Database-backed check: it resets every ref output, unpacks the certificate like the
        /// first overload and then picks the status from the flag or from ValidateVelocityCert.
        /// </summary>
        public static CAK.PivCardAuthenticationResponse validate(PivCardAuthenticationRequest request, 
                VelocityCertCheck.CDb objDb, Boolean fAlwaysReturnValidStatus, ref Boolean fCertFound, 
                ref VelocityCertCheck.CertCheck.enCertStatus eStatus, ref long lngHostUserId, 
                ref String strFirstName, ref String strLastName, ref String strValidateVelocityCertError )
        {
            fCertFound = false;
            eStatus = VelocityCertCheck.CertCheck.enCertStatus.UNDEFINED;
            lngHostUserId = -1;
            strFirstName = "";
            strLastName = "";
            strValidateVelocityCertError = "";

            // Same unpacking as the first overload; a change to the TLV format must be made in
            // both.
            Org.BouncyCastle.Asn1.Asn1Object asn1Object = Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(request.pivCertificateTlv);
            Org.BouncyCastle.Asn1.DerApplicationSpecific derApplicationSpecific = (Org.BouncyCastle.Asn1.DerApplicationSpecific)asn1Object;
            if (derApplicationSpecific.ApplicationTag != 0x13) // PivCertTlv 
            { throw new Exception("Invalid PivCertTlv tag " + derApplicationSpecific.ApplicationTag); }

            Org.BouncyCastle.Asn1.Asn1InputStream parser2 = new Org.BouncyCastle.Asn1.Asn1InputStream(derApplicationSpecific.GetContents());
            Org.BouncyCastle.Asn1.DerApplicationSpecific certValue = (Org.BouncyCastle.Asn1.DerApplicationSpecific)parser2.ReadObject();
            Org.BouncyCastle.Asn1.DerApplicationSpecific certInfo = (Org.BouncyCastle.Asn1.DerApplicationSpecific)parser2.ReadObject();
            if (certInfo.GetContents().Length != 1) { throw new Exception("Fixed content for certInfo must have length = 1"); }

            byte[] x509Cert = certValue.GetContents();
            if (certInfo.GetContents()[0] == 1) // gzipped
            {
                GZipStream gZipStream = new GZipStream(new System.IO.MemoryStream(x509Cert), CompressionMode.Decompress);
                byte[] buffer = new byte[4096];
                using (System.IO.MemoryStream memory = new System.IO.MemoryStream())
                {
                    int count = 0;
                    do
                    {
                        count = gZipStream.Read(buffer, 0, 4096);
                        if (count > 0)
                        {
                            memory.Write(buffer, 0, count);
                            if (memory.Length > maxCertificateLength) { throw new Exception("Decompressed certificate is larger than " + maxCertificateLength + " bytes"); }
                        }
                    }
                    while (count > 0);
                    x509Cert = memory.ToArray();
                }
            }
            else if (certInfo.GetContents()[0] != 0)
            { throw new System.Exception("Unknown certInfo content = " + certInfo.GetContents()[0]); }

            // The certificate is parsed twice: the BouncyCastle object serves getFasnc, and
            // X509Certificate2 supplies the DER export. Either parser throws on bad certificate
            // bytes.
            Org.BouncyCastle.X509.X509CertificateParser certificateParser = new Org.BouncyCastle.X509.X509CertificateParser();
            Org.BouncyCastle.X509.X509Certificate x509Certificate = certificateParser.ReadCertificate(x509Cert);
            X509Certificate2 x509Certificate2 = new X509Certificate2(x509Cert);
            // This DER encoding is what ValidateVelocityCert receives to look the certificate up.
            byte[] derEncodedObject = x509Certificate2.Export(X509ContentType.Cert);

            string strTemp = "";
            CAK.PivCardAuthenticationResponse authenticationResponse = new PivCardAuthenticationResponse();

            // Skips the database entirely, so fCertFound, eStatus and the user fields keep their
            // reset values.
            if (fAlwaysReturnValidStatus)
            { authenticationResponse.certificateStatus = CertificateStatus.VALID;  }
            else
            {
                // A false return is recorded as error text, and the test below then forces INVALID
                // even if fCertFound was set.
                if( !VelocityCertCheck.CertCheck.ValidateVelocityCert(objDb, derEncodedObject, ref fCertFound, ref eStatus, ref lngHostUserId,
                                ref strFirstName, ref strLastName, ref strTemp))
                {
                    strValidateVelocityCertError = "ValidateVelocityCert failed: " + strTemp;
                }

                // Example: found with eStatus Active gives VALID; found with any other status, not
                // found, or a failed call each give INVALID.
                if (!fCertFound || strValidateVelocityCertError != "")
                { authenticationResponse.certificateStatus = CertificateStatus.INVALID; }
                else if (eStatus == VelocityCertCheck.CertCheck.enCertStatus.Active)
                { authenticationResponse.certificateStatus = CertificateStatus.VALID; }
                else
                { authenticationResponse.certificateStatus = CertificateStatus.INVALID; }
            }

            // For a VALID certificate a getFasnc exception propagates, so handleCertRequest's
            // catch sends INVALID instead. For other statuses the exception is ignored and fascn
            // stays null.
            if (CertificateStatus.VALID == authenticationResponse.certificateStatus)
            { authenticationResponse.fascn = getFasnc(x509Certificate); }
            else // Certificate status is not VALID.  Still return fascn if it can be read
            {
                try
                { authenticationResponse.fascn = getFasnc(x509Certificate); }
                catch (Exception)
                { }
            }

            return authenticationResponse;
        }


        /// <summary>
        /// Takes the fascn from the subject name's serialNumber attribute by hex-decoding its text.
        /// Without one, it scans the subject alternative names for a two-element entry whose text
        /// starts with a fixed prefix.
        /// </summary>
        public static byte[] getFasnc(Org.BouncyCastle.X509.X509Certificate certificate)
        {
            System.Collections.IList x500SerialNumber = certificate.SubjectDN.GetValueList(Org.BouncyCastle.Asn1.X509.X509Name.SerialNumber);
            if (x500SerialNumber != null && x500SerialNumber.Count > 0)
            {
                // Only the first serialNumber value is used when the subject has several.
                string temp = (string)x500SerialNumber[0];
                return Org.BouncyCastle.Utilities.Encoders.Hex.Decode(temp);
            }
            else
            {
                System.Collections.ICollection altNames = certificate.GetSubjectAlternativeNames();
                System.Collections.IEnumerator iter = altNames.GetEnumerator();
                while (iter.MoveNext())
                {
                    Object obj = iter.Current;
                    if (obj is System.Collections.ArrayList)
                    {
                        System.Collections.ArrayList altName = (System.Collections.ArrayList)obj;
                        if (altName.Count == 2 && altName[1] is string)
                        {
                            string gccidN = (string)altName[1];
                            if (gccidN.StartsWith("" + "[2.16.840.1.101.3.6.6, [0]"))
                            {
                                // Decodes the text between the prefix and the final character,
                                // which is dropped. With prefix length P and text length L the
                                // substring has L - 1 - P characters, so the prefix followed by
                                // 0A0B] yields the bytes 0x0A and 0x0B.
                                return Org.BouncyCastle.Utilities.Encoders.Hex.Decode(gccidN.Substring(("" + "[2.16.840.1.101.3.6.6, [0]").Length, gccidN.Length - 1 - ("" + "[2.16.840.1.101.3.6.6, [0]").Length));
                            }
                        }
                    }
                }
            }
            // Reached when there is no serialNumber and no matching alternative name; callers then
            // get an empty, non-null array.
            return new byte[0];
        }
    }
}

/*
 * Builds and parses the tag-based ProtocolMessage objects exchanged between devices and servers.
 * Each builder creates a message with one MessageIdTypes value and appends ProtocolData elements
 * keyed by ushort tags, with nested groups built as a ProtocolDataCollection and added as a single
 * element. Each parser does the reverse: it checks the message id, finds elements by tag with
 * FirstOrDefault or a switch, and converts them with AsGuid, AsString, AsInt32, AsDateTime and
 * similar calls. Raw tags from 0x8000 upward mean different things under different message ids, so
 * a builder and its parser must agree on the same tag table. All members are static and share no
 * state, and several parsers report a reply with no elements as pending rather than as an error.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Drawing;

using TorriBex.Biometric;
using TorriBex.Messaging.MessageDataContracts;
using TorriBex.Wiegand;
using TorriBex.Data;
using TorriBex.Data.Certificates;

namespace TorriBex.Messaging
{
    /// <summary>
    /// Named tags from ReservedTagsEnum keep one meaning across messages, while raw tags are local
    /// to each message id: 0x8000 is the error text in InvalidRequest, the DHCP flag in
    /// SendEthernetConfiguration and the operator group in SendOperators. Check both the builder
    /// and the parser for a message before renumbering any tag.
    /// </summary>
    public class MessageBuilder
    {
        /// <summary>
        /// This is a generic message indicating that the message was successfully received.  It does
        /// not necessarily indicate that the message was successfully processed.
        /// </summary>
        public static ProtocolMessage ReceivedOk()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.ReceivedOk };
        }

        /// <summary>
        /// The detail text comes from the resource file and goes under 0x8000, the tag
        /// GetErrorMessageDetails reads, so a caller gets that text back through that method.
        /// </summary>
        public static ProtocolMessage UnknownMessage()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.UnknownMessage };
            msg.DataElements.Add((ushort)0x8000, Properties.Resource.UnknownMessageDetails);

            return msg;
        }

        /// <summary>
        /// A null details argument yields a message with no elements, and GetErrorMessageDetails
        /// then returns an empty string. An empty string is not null, so it is still written as an
        /// element.
        /// </summary>
        public static ProtocolMessage InvalidRequest(string details)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.InvalidRequest };

            //  Add this information to the message if it is available.
            if (details != null)
            {
                var item = new ProtocolData()
                {
                    Tag = 0x8000,
                };

                // Set turns the string into the element's value; the tag is fixed in the
                // initializer before the element joins the message.
                item.Set(details);

                msg.DataElements.Add(item);
            }

            return msg;
        }

        /// <summary>
        /// Same shape as InvalidRequest and OperationFailed; only the message id differs, and
        /// IsErrorMessage treats all three as errors.
        /// </summary>
        public static ProtocolMessage InvalidData(string details)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.InvalidData };

            //  Add this information to the message if it is available.
            if (details != null)
            {
                var item = new ProtocolData()
                {
                    Tag = 0x8000,
                };

                item.Set(details);

                msg.DataElements.Add(item);
            }

            return msg;
        }

        /// <summary>
        /// Details, when non-null, sit under 0x8000 where GetErrorMessageDetails looks for them; a
        /// null argument gives a message with the id alone.
        /// </summary>
        public static ProtocolMessage OperationFailed(string details)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.OperationFailed };

            //  Add this information to the message if it is available.
            if (details != null)
            {
                var item = new ProtocolData()
                {
                    Tag = 0x8000,
                };

                item.Set(details);

                msg.DataElements.Add(item);
            }

            return msg;
        }

        /// <summary>
        /// Carries only the message id, with no detail element.
        /// </summary>
        public static ProtocolMessage ServerSiteKeyMissing()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.ServerSiteKeyMissing };
        }

        public static ProtocolMessage ServerSiteKeyInvalid()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.ServerSiteKeyInvalid };
        }

        /// <summary>
        /// Sends the user id, a single-byte finger number and an optional image flag. The finger
        /// number is wrapped in a one-byte array, the exact length ParseSendEnrolledPrint requires
        /// of the FingerNumber element in a reply.
        /// </summary>
        public static ProtocolMessage BeginRemotePrintEnrollment(
            Guid userID,
            byte fingerNumber,
            bool captureFingerprintImages)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.BeginRemotePrintEnrollment };

            var userIDData = new ProtocolData()
            {
                Tag = (ushort)ReservedTagsEnum.UserId,
            };
            userIDData.Set(userID);

            msg.DataElements.Add(userIDData);

            var fingerNumberData = new ProtocolData()
            {
                Tag = (ushort)ReservedTagsEnum.FingerNumber,
            };
            fingerNumberData.Set(new byte[] { fingerNumber });

            msg.DataElements.Add(fingerNumberData);

            //  Capture the full fingerprint images (GIF) in the response
            if (captureFingerprintImages)
            {
                // Added only when true, so a request that does not want images carries no 0x8000
                // element at all.
                msg.DataElements.Add((ushort)0x8000, captureFingerprintImages);
            }

            return msg;
        }

        /// <summary>
        /// Passing null gives a GetProperties message with no property name elements.
        /// </summary>
        public static ProtocolMessage GetProperties()
        {
            return GetProperties((IEnumerable<string>)null);
        }

        /// <summary>
        /// Each name becomes its own PropertyName element in enumeration order; a null or empty
        /// sequence leaves the message without elements.
        /// </summary>
        public static ProtocolMessage GetProperties(IEnumerable<string> propertyNames)
        {
            ProtocolMessage msg = new ProtocolMessage()
            {
                MessageId = MessageIdTypes.GetProperties
            };

            if ((propertyNames != null) && (propertyNames.Any()))
            {
                foreach (string name in propertyNames)
                {
                    msg.DataElements.Add(ReservedTagsEnum.PropertyName, name);
                }
            }

            return msg;
        }

        /// <summary>
        /// sendBinaries goes first under 0x8001, then one 0x8000 element per package id. packageIDs
        /// must not be null, since the foreach would throw; an empty sequence gives the same
        /// message as the one-argument overload.
        /// </summary>
        public static ProtocolMessage GetPackages(bool sendBinaries, IEnumerable<Guid> packageIDs)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetPackages };

            msg.DataElements.Add((ushort)0x8001, sendBinaries);

            foreach (var packageID in packageIDs)
            {
                msg.DataElements.Add((ushort)0x8000, packageID);
            }

            return msg;
        }

        public static ProtocolMessage GetStatus()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.GetStatus };
        }

        /// <summary>
        /// Only the binaries flag is written, so this matches the two-argument overload called with
        /// an empty id list.
        /// </summary>
        public static ProtocolMessage GetPackages(bool sendBinaries)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetPackages };

            msg.DataElements.Add((ushort)0x8001, sendBinaries);

            return msg;
        }

        /// <summary>
        /// Each card type id is written as its own element with tag 0x0800; a null sequence throws
        /// when enumerated and an empty one gives a message with only the id.
        /// </summary>
        public static ProtocolMessage GetCardTypes(IEnumerable<Guid> cardTypeIds)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetCardType };

            //  Specify one or more card types
            foreach (var id in cardTypeIds)
            {
                msg.DataElements.Add((ushort)0x0800, id);
            }

            return msg;
        }

        /// <summary>
        /// Same tag and layout as GetCardTypes; only the message id differs.
        /// </summary>
        public static ProtocolMessage GetCardLayout(IEnumerable<Guid> cardTypeIds)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetCardLayout };

            //  Specify one or more card types
            foreach (var id in cardTypeIds)
            {
                msg.DataElements.Add((ushort)0x0800, id);
            }

            return msg;
        }

        public static ProtocolMessage GetEthernetConfiguration()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.GetEthernetConfiguration };
        }

        public static ProtocolMessage GetEnrolledPrint()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.GetEnrolledPrint };
        }

        /// <summary>
        /// GetUser sends the numeric value as a decimal string, so declaration order fixes what is
        /// sent: All 0, Id 1, Data 2, Fingerprints 3, FingerNumbers 4. Reordering or inserting
        /// members changes the wire values.
        /// </summary>
        public enum ReturnedUserData
        {
            All,
            Id,
            Data,
            Fingerprints,
            FingerNumbers
        }
        /// <summary>
        /// Retrieves the specified User(s) from the device's configuration.
        /// </summary>
        /// <param name="returnedData">Specifies what type of data is returned for each User.  A return value of ReturnedData.All will
        /// return all data that is available for each user except for template prints.  A return value of ReturnedData.Id will return
        /// only the user ids.  A return value of ReturnedData.Data will return all User data (name, etc.) for each user.  A return value
        /// of ReturnedData.Fingerprints will return all data (name, etc.) and all enrolled fingerprints for enabled, non-deleted fingers.</param>
        /// <param name="userIds">Specifies one or more userIds of Users whose data will be returned.  If no userIds are specified, then the
        /// requested data will be returned for all users.</param>
        /// <param name="modifiedAfter">If specified, then only returns User records that have been created or modified on or after the
        /// specified date.</param>
        public static ProtocolMessage GetUser(
            ReturnedUserData returnedData, 
            IEnumerable<Guid> userIds, 
            DateTime? modifiedAfter)
        {
            // The elements go in this order: the option string at 0x8000, then the optional
            // modification date, then the user ids. The option is the enum cast to int and turned
            // into text, so ReturnedUserData.Fingerprints is sent as the string "3", not as a
            // binary integer.
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetUser };

            //  Add the option that specifies what data should be included in the response
            msg.DataElements.Add(
                (ushort)0x8000, 
                ((int)returnedData).ToString());

            // The UserModificationDate element is written only when modifiedAfter has a value.
            if (modifiedAfter.HasValue)
            {
                msg.DataElements.Add(
                    ReservedTagsEnum.UserModificationDate,
                    modifiedAfter.Value);
            }

            //  Add the user ids.  If no user ids are specified then the reply message should include
            //  records for all known users.
            if (userIds != null)
            {
                // A null userIds and an empty sequence both leave out every UserId element; each
                // id in the sequence, duplicates included, is written as a separate element.
                foreach (var id in userIds)
                {
                    msg.DataElements.Add((ushort)ReservedTagsEnum.UserId, id);
                }
            }

            return msg;
        }

        public static ProtocolMessage EndRemotePrintEnrollment()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.EndRemotePrintEnrollment };
        }

        /// <summary>
        /// Unlike enrollment, this always carries a PrintTemplate element, built from printTemplate
        /// exactly as passed in; the user id and one-byte finger number are encoded the same way as
        /// in BeginRemotePrintEnrollment.
        /// </summary>
        public static ProtocolMessage BeginRemotePrintVerification(
            Guid userID,
            byte fingerNumber,
            byte[] printTemplate)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.BeginRemotePrintVerification };

            var userIDData = new ProtocolData()
            {
                Tag = (ushort)ReservedTagsEnum.UserId,
            };
            userIDData.Set(userID);

            msg.DataElements.Add(userIDData);

            var fingerNumberData = new ProtocolData()
            {
                Tag = (ushort)ReservedTagsEnum.FingerNumber,
            };
            fingerNumberData.Set(new byte[] { fingerNumber });

            msg.DataElements.Add(fingerNumberData);

            //  The print template
            var printTemplateData = new ProtocolData()
            {
                Tag = (ushort)ReservedTagsEnum.PrintTemplate,
            };
            printTemplateData.Set(printTemplate);

            msg.DataElements.Add(printTemplateData);

            return msg;
        }

        public static ProtocolMessage GetPrintVerificationResult()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.GetPrintVerificationResult };
        }

        public static ProtocolMessage EndRemotePrintVerification()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.EndRemotePrintVerification };
        }

        public static ProtocolMessage GetTime()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.GetTime };
        }

        /// <summary>
        /// The time goes under the reserved Timestamp tag, the element ParseSendTime requires and
        /// checks for length.
        /// </summary>
        public static ProtocolMessage SendTime(DateTime theTime)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendTime };

            var item = new ProtocolData()
            {
                Tag = (ushort)ReservedTagsEnum.Timestamp,
            };

            item.Set(theTime);

            msg.DataElements.Add(item);

            return msg;
        }

        /// <summary>
        /// The four settings use fixed tags 0x8000 to 0x8003 in this order: DHCP flag, address,
        /// subnet, gateway. All four are written whatever the DHCP flag says.
        /// </summary>
        public static ProtocolMessage SendEthernetConfiguration(
            bool dhcpEnabled,
            string ip,
            string subnet,
            string gateway)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendEthernetConfiguration };

            var item = new ProtocolData()
            {
                Tag = 0x8000,
            };

            item.Set(dhcpEnabled);

            msg.DataElements.Add(item);

            // The item variable is reused, but each element is a new ProtocolData instance, so
            // elements already added to the message are not altered.
            item = new ProtocolData()
            {
                Tag = 0x8001,
            };

            item.Set(ip);

            msg.DataElements.Add(item);

            item = new ProtocolData()
            {
                Tag = 0x8002,
            };

            item.Set(subnet);

            msg.DataElements.Add(item);

            item = new ProtocolData()
            {
                Tag = 0x8003,
            };

            item.Set(gateway);

            msg.DataElements.Add(item);

            return msg;
        }

        /// <summary>
        /// Each operator becomes one 0x8000 composite element. Inside it, 0x8000 to 0x8006 have
        /// meanings local to that composite, so they do not clash with the outer 0x8000 that wraps
        /// it.
        /// </summary>
        public static ProtocolMessage SendOperators(IEnumerable<OperatorSet> operators)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendOperator };

            foreach (var _operator in operators)
            {
                //  For each operator create the following data group:
                //  
                //  TAG = 0x8000, (Operator Item)   <-- operator item included in outer message
                //                  TAG = 0x0041, (User ID)
                //                  TAG = 0x8000, (Password Salt)
                //                  TAG = 0x8001, (Status)
                //                  TAG = 0x8002, (Password Hash)
                //                  TAG = 0x8003, (Username)
                //                  TAG = 0x8004, (Created)
                //                  TAG = 0x8005, (Last Modified)
                //                  TAG = 0x8006, (Last Login)
                var operatorData = new ProtocolDataCollection()
                    .Add(ReservedTagsEnum.UserId, _operator.UserId)
                    .Add((ushort)0x8000, _operator.PasswordSalt)
                    .Add((ushort)0x8001, _operator.Status)
                    .Add((ushort)0x8002, _operator.PasswordHash)
                    .Add((ushort)0x8003, _operator.Username)
                    .Add((ushort)0x8004, _operator.Created)
                    .Add((ushort)0x8005, _operator.Modified)
                    .Add((ushort)0x8006, _operator.LastLogin);

                // Prints are optional: a null or empty Prints list adds no OperatorPrints groups.
                // Each print adds its own OperatorPrints composite, so an operator with three
                // prints carries three such elements.
                if (_operator.Prints != null &&
                    _operator.Prints.Any())
                {
                    foreach (var print in _operator.Prints)
                    {
                        //       TAG = 0x004A, (Print Item)
                        //                  TAG = 0x0042, LEN = 0001, (Finger Number)
                        //                  TAG = 0x0044, LEN = nnnn, (Print Template)
                        //                  TAG = 0x0062, (Modified)
                        var printData = (new ProtocolDataCollection()
                            .Add(ReservedTagsEnum.FingerNumber, (byte)print.FingerNumber)
                            .Add(ReservedTagsEnum.PrintTemplate, print.Template)
                            .Add(ReservedTagsEnum.DateModified, print.ModifiedOn));

                        // Print groups are added after the scalar fields, so inside each operator
                        // composite the fixed fields always come before any print group.
                        operatorData.Add(ReservedTagsEnum.OperatorPrints, printData);
                    }
                }

                // The composite goes under the outer 0x8000 tag, the only top-level tag
                // ParseSendOperator reads.
                msg.DataElements.Add((ushort)0x8000, operatorData);
            }

            return msg;
        }

        /// <summary>
        /// One UserId element per id; the OperatorSet overload below produces the same message by
        /// taking each set's UserId.
        /// </summary>
        public static ProtocolMessage RemoveOperator(IEnumerable<Guid> operatorIds)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.RemoveOperator };

            //  Specify one or more operators
            foreach (var id in operatorIds)
            {
                msg.DataElements.Add(ReservedTagsEnum.UserId, id);
            }

            return msg;
        }

        /// <summary>
        /// Only UserId is read from each OperatorSet; every other operator field is ignored.
        /// </summary>
        public static ProtocolMessage RemoveOperator(IEnumerable<OperatorSet> operators)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.RemoveOperator };

            //  Specify one or more operators
            foreach (var id in operators)
            {
                msg.DataElements.Add(ReservedTagsEnum.UserId, id.UserId);
            }

            return msg;
        }

        /// <summary>
        /// No filter elements; the id-based GetOperator overloads start from this message and
        /// append UserId elements to it.
        /// </summary>
        public static ProtocolMessage GetOperator()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetOperator };

            return msg;
        }

        /// <summary>
        /// The print flag is sent under 0x8001 only when true. It cannot be combined with id
        /// filters, because the id overloads start from the parameterless GetOperator.
        /// </summary>
        public static ProtocolMessage GetOperator(bool returnPrints)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetOperator };

            //  Specify that the results should include prints
            if (returnPrints)
            {
                msg.DataElements.Add((ushort)0x8001, true);
            }

            return msg;
        }

        /// <summary>
        /// Reuses GetOperator() so the message id stays the same, then appends the operator ids in
        /// enumeration order.
        /// </summary>
        public static ProtocolMessage GetOperator(IEnumerable<Guid> operatorIds)
        {
            var msg = GetOperator();

            //  Specify one or more operators
            foreach (var id in operatorIds)
            {
                msg.DataElements.Add(ReservedTagsEnum.UserId, id);
            }

            return msg;
        }

        /// <summary>
        /// Same as the Guid overload, but each id is taken from an OperatorSet's UserId.
        /// </summary>
        public static ProtocolMessage GetOperator(IEnumerable<OperatorSet> operators)
        {
            var msg = GetOperator();

            //  Specify one or more operators
            foreach (var id in operators)
            {
                msg.DataElements.Add(ReservedTagsEnum.UserId, id.UserId);
            }

            return msg;
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="message"/> is null.</exception>
        /// <exception cref="ArgumentException">Thrown when the <paramref name="message"/> is not a valid SEND OPERATOR message.</exception>
        public static IEnumerable<OperatorSet> ParseSendOperator(ProtocolMessage message)
        {
            // Null input and a wrong message id are rejected before anything is read. Top-level
            // elements whose tag is not 0x8000 are skipped without error.
            if (message == null)
            {
                throw new ArgumentNullException("message");
            }

            if (message.MessageId != MessageIdTypes.SendOperator)
            {
                throw new ArgumentException(Properties.Resource.MessageNotTypeSendOperatorException);
            }

            var operators = new List<OperatorSet>();

            foreach (var data in message.DataElements)
            {
                if (data.Tag == 0x8000)
                {
                    // AsProtocolData reads the element's value back as the nested elements of one
                    // operator composite.
                    ICollection<ProtocolData> operatorData = data.AsProtocolData();

                    OperatorSet _operator = new OperatorSet();
                    // The operator is added to the list before its fields are filled, so a
                    // composite with no recognised tags still yields an OperatorSet holding
                    // default values.
                    operators.Add(_operator);

                    foreach (var _data in operatorData)
                    {
                        // Tags not listed here, including the OperatorPrints groups that
                        // SendOperators writes, are not read, so the returned sets carry no
                        // prints. A repeated tag overwrites the earlier value.
                        switch (_data.Tag)
                        {
                            case (ushort)ReservedTagsEnum.UserId:
                                _operator.UserId = _data.AsGuid();
                                break;

                            case 0x8000:
                                _operator.PasswordSalt = _data.AsString();
                                break;

                            case 0x8001:
                                _operator.Status = _data.AsInt32();
                                break;

                            case 0x8002:
                                _operator.PasswordHash = _data.AsString();
                                break;

                            case 0x8003:
                                _operator.Username = _data.AsString();
                                break;

                            case 0x8004:
                                _operator.Created = _data.AsDateTime();
                                break;

                            case 0x8005:
                                _operator.Modified = _data.AsDateTime();
                                break;

                            case 0x8006:
                                _operator.LastLogin = _data.AsDateTime();
                                break;
                        }
                    }
                }
            }

            return operators;
        }

        public static ProtocolMessage CalibrateFingerprintSensor()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.CalibrateFingerprintSensor };
        }

        public static ProtocolMessage StartGateApp()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.StartGateApp };
        }

        public static ProtocolMessage KillGateApp()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.KillGateApp };
        }

        public static ProtocolMessage Reboot()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.Reboot };
        }

        public static ProtocolMessage FactoryReset()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.FactoryReset };
        }

        /// <summary>
        /// The site key bytes are written under the shared ServerSiteKey tag exactly as passed in.
        /// </summary>
        public static ProtocolMessage UnRegister(byte[] siteKey)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.UnRegister };

            //  Include the server site key in the message.
            msg.DataElements.Add(ReservedTagsEnum.ServerSiteKey, siteKey);

            return msg;
        }

        /// <summary>
        /// The address, TCP port and TLS port use 0x8000 to 0x8002, and the site key uses the
        /// shared ServerSiteKey tag. Add returns the collection, which is what lets the four calls
        /// be chained.
        /// </summary>
        public static ProtocolMessage Register(
            string serverAddress,
            Int32 serverTcpPort,
            Int32 serverTlsPort,
            byte[] siteKey)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.Register };

            //  Write the server address, ports and site key
            msg.DataElements
                .Add((ushort)0x8000, serverAddress)
                .Add((ushort)0x8001, serverTcpPort)
                .Add((ushort)0x8002, serverTlsPort)
                .Add(ReservedTagsEnum.ServerSiteKey, siteKey);

            return msg;
        }

        public static ProtocolMessage IndicateDevice()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.IndicateDevice };
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="cardLayouts"/> is null.</exception>
        public static ProtocolMessage SendCardLayout(IEnumerable<DeviceCardLayout> cardLayouts)
        {
            // Null input throws at once; an empty sequence is accepted and gives a message with no
            // layouts.
            if (cardLayouts == null)
            {
                throw new ArgumentNullException("cardLayouts");
            }

            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendCardLayout };

            foreach (var cardLayout in cardLayouts)
            {
                //  For each card layout create the following data group:
                //  
                //  TAG = 0x8000, LEN s, (Card Layout Item)
                //                  TAG = 0x8000, LEN 16, (Card Layout ID)
                //                  TAG = 0x8001, LEN 16, (Card Type ID)
                //                  TAG = 0x8002, LEN 7, (Card Layout Creation Date)
                //                  TAG = 0x8003, LEN 4, (Admin Block Start, optional)
                //                  TAG = 0x8004, (Admin Block Key, optional)
                //                  TAG = 0x8005, (Site Code, optional)
                //                  TAG = 0x8006, LEN 7, (Card Layout Expiration Date, optional)

                //  Create the required data elements.
                var cardLayoutData = new ProtocolDataCollection()
                    .Add((ushort)0x8000, cardLayout.CardLayoutID)
                    .Add((ushort)0x8001, cardLayout.CardTypeID)
                    .Add((ushort)0x8002, cardLayout.CreatedOn);

                //  Optional data for this card layout
                if (cardLayout.AdminBlockStart != null)
                {
                    // Nullable fields are tested against null and written through .Value, so the
                    // element holds the plain value. A layout with none of the four optional
                    // fields still has exactly three elements.
                    cardLayoutData.Add(
                        (ushort)0x8003,
                        cardLayout.AdminBlockStart.Value);
                }

                // AdminBlockKey and SiteCode are written as they are; an empty key or an empty
                // site code is still written, because only null is skipped.
                if (cardLayout.AdminBlockKey != null)
                {
                    cardLayoutData.Add(
                        (ushort)0x8004,
                        cardLayout.AdminBlockKey);
                }

                if (cardLayout.SiteCode != null)
                {
                    cardLayoutData.Add(
                        (ushort)0x8005,
                        cardLayout.SiteCode);
                }

                if (cardLayout.ExpiresOn != null)
                {
                    cardLayoutData.Add(
                        (ushort)0x8006,
                        cardLayout.ExpiresOn.Value);
                }

                //  Now add the card layout data to the message
                msg.DataElements.Add(
                    (ushort)0x8000,
                    cardLayoutData);
            }

            return msg;
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="cardTypes"/> is null.</exception>
        public static ProtocolMessage SendCardType(IEnumerable<DeviceCardType> cardTypes)
        {
            // Null input throws; every card type gets all four fields with no optional parts,
            // under the tags ParseSendCardType reads back.
            if (cardTypes == null)
            {
                throw new ArgumentNullException("cardTypes");
            }

            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendCardType };

            foreach (var cardType in cardTypes)
            {
                //  For each card type create the following data group:
                //  
                //  TAG = 0x8000, LEN s, (Card Type Item)
                //                  TAG = 0x8000, LEN 16, (Card Type ID)
                //                  TAG = 0x8001, (Name)
                //                  TAG = 0x8002, LEN 4, (Size)
                //                  TAG = 0x8003, LEN 4, (Block Size)

                //  Create the required data elements.
                var cardTypeData = new ProtocolDataCollection()
                    .Add((ushort)0x8000, cardType.CardTypeId)
                    .Add((ushort)0x8001, cardType.Name)
                    .Add((ushort)0x8002, cardType.Size)
                    .Add((ushort)0x8003, cardType.BlockSize);

                //  Now add the card type data to the message
                msg.DataElements.Add(
                    (ushort)0x8000,
                    cardTypeData);
            }

            return msg;
        }

        /// <summary>
        /// Null data leaves the message without elements; otherwise the bytes go under 0x8000.
        /// </summary>
        public static ProtocolMessage BeginWriteCardData(byte[] data)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.BeginWriteCardData };

            //  Include the card data in the message if it is available.
            if (data != null)
            {
                var item = new ProtocolData()
                {
                    Tag = 0x8000,
                };

                item.Set(data);

                msg.DataElements.Add(item);
            }

            return msg;
        }

        public static ProtocolMessage GetWriteCardData()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetWriteCardData };

            return msg;
        }

        public static ProtocolMessage EndWriteCardData()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.EndWriteCardData };

            return msg;
        }

        /// <summary>
        /// The serial number is optional in this message, but ParseSendWriteCardData throws
        /// MessageFormatException when a non-empty reply lacks 0x8000.
        /// </summary>
        public static ProtocolMessage SendWriteCardData(string cardSerialNumber)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendWriteCardData };

            //  Include the card serial number in the message if it is available.
            if (cardSerialNumber != null)
            {
                var item = new ProtocolData()
                {
                    Tag = 0x8000,
                };

                item.Set(cardSerialNumber);

                msg.DataElements.Add(item);
            }

            return msg;
        }

        /// <summary>
        /// Starts from the single-argument overload, so the template flag is always the first
        /// element, followed by one 0x8001 element per line holding the WiegandLineID cast to byte.
        /// </summary>
        public static ProtocolMessage GetWiegand(
            bool includeTemplates,
            IEnumerable<WiegandLineID> lines)
        {
            var msg = GetWiegand(includeTemplates);

            //  Include the wiegand lines in the message.
            foreach (var wiegandLine in lines)
            {
                msg.DataElements.Add(
                    (ushort)0x8001,
                    (byte)wiegandLine);
            }

            return msg;
        }

        /// <summary>
        /// The flag is written as the text "1" or "0", unlike BeginReadCardData and GetPackages,
        /// which add their flags as bool values.
        /// </summary>
        public static ProtocolMessage GetWiegand(bool includeTemplates)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetWiegand };

            //  Specify whether the templates should be included in the response.
            msg.DataElements.Add((ushort)0x8000, includeTemplates ? "1" : "0");

            return msg;
        }

        public static ProtocolMessage Request1ToNServerMatch_Finger(
            FingerNumber? fingerNumber,
            byte[] printTemplate)
        {
            // Builds two composites: PrintMatchingData with the options, an optional finger number
            // and the template, and IncludeDataWhenFound listing the user fields to return on a
            // match. The single optionsData collection, with CheckError and CheckLFD both set to
            // Constants.SkipControlField as a byte, is added to both composites.
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.Request1_N_ServerMatch };

            //  The options TLV required in all of the component elements of this composite TLV
            var optionsData = new ProtocolDataCollection()
                .Add((ushort)ReservedTagsEnum.CheckError, (byte)Constants.SkipControlField)
                .Add((ushort)ReservedTagsEnum.CheckLFD, (byte)Constants.SkipControlField);

            //  "Finger match data" composite TLV
            {
                // The braces only scope the local variables, keeping this block's names apart from
                // the response block below.
                var data = new ProtocolDataCollection();

                //  Options TLV
                //  Function:   Composite; Group of TLV's completes feature set
                //  Format:     Holds bit mapped option switches from test host to server
                data.Add(
                    (ushort)ReservedTagsEnum.MatchingOptions,
                    optionsData);

                //  If the finger number is not specified, then the fingerprint match will be indexless
                if ((fingerNumber != null) &&
                    (fingerNumber != FingerNumber.Unspecified))
                {
                    // Null and FingerNumber.Unspecified both leave out the finger number element,
                    // giving the indexless match described above; any other value is cast to byte.
                    data.Add(
                        (ushort)ReservedTagsEnum.FingerNumber,
                        (byte)fingerNumber.Value);
                }

                //  Print Data
                //  Function:   Holds fingerprint template and verification data
                //  Format:     allows any format; e.g., Approved Compact, Extended
                data.Add(
                    (ushort)ReservedTagsEnum.PrintTemplate,
                    printTemplate);

                //  Attach the print match data
                msg.DataElements.Add(
                    (ushort)ReservedTagsEnum.PrintMatchingData,
                    data);
            }

            //  "If Match Found copy These User Fields in the Response" composite TLV
            {
                //  Options TLV
                //  Function:   Composite; Group of TLV's completes feature set
                //  Format:     Holds bit mapped option switches from test host to server
                var responseData = new ProtocolDataCollection()
                    .Add(
                        (ushort)ReservedTagsEnum.MatchingOptions,
                        optionsData);

                // Each requested field is written with an empty string value, so here the tags
                // themselves name the fields wanted in the reply; ParseReplyServerMatch reads the
                // same four tags back.
                responseData      //  Holds User ID
                    .Add((ushort)ReservedTagsEnum.UserId, string.Empty)
                    //  User-Panel number / biometric credential number
                    //  Function:   Access control admin panel assigned ID number of the User
                    //  Format:     String of USASCII characters
                    .Add((ushort)ReservedTagsEnum.PanelID, string.Empty)
                    //Function:     User Given name
                    .Add((ushort)ReservedTagsEnum.FirstName, string.Empty)
                    //  User's Family name
                    //  Format:     String of USASCII characters
                    .Add((ushort)ReservedTagsEnum.LastName, string.Empty);

                //  Attach the response data
                msg.DataElements.Add(
                    (ushort)ReservedTagsEnum.IncludeDataWhenFound,
                    responseData);
            }
            return msg;
        }

        /// <summary>
        /// Error form of the reply: only the Status element with the given code and no user fields.
        /// ParseReplyServerMatch returns that code as matchResult and a User with only defaults.
        /// </summary>
        public static ProtocolMessage ReplyServerMatch(int errorCode)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.Reply_N_ServerMatch };

            msg.DataElements.Add(
                ReservedTagsEnum.Status,
                errorCode);

            return msg;
        }

        /// <summary>
        /// Status is 1 for a match and 0 otherwise. With no match nothing else is written, so the
        /// user arguments are ignored.
        /// </summary>
        public static ProtocolMessage ReplyServerMatch(
            bool wasMatched,
            Guid userId,
            string panelId,
            string firstName,
            string lastName,
            bool isDuress,
            int fingerNumber)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.Reply_N_ServerMatch };

            msg.DataElements.Add(
                ReservedTagsEnum.Status,
                wasMatched ? 1 : 0);

            if (wasMatched)
            {
                // Guid.Empty counts as no user id and is left out; null strings are left out too,
                // while empty strings are written.
                if (userId != Guid.Empty)
                {
                    msg.DataElements.Add(
                        ReservedTagsEnum.UserId,
                        userId);
                }

                if (panelId != null)
                {
                    msg.DataElements.Add(
                        ReservedTagsEnum.PanelID,
                        panelId);
                }

                if (firstName != null)
                {
                    msg.DataElements.Add(
                        ReservedTagsEnum.FirstName,
                        firstName);
                }

                if (lastName != null)
                {
                    msg.DataElements.Add(
                        ReservedTagsEnum.LastName,
                        lastName);
                }

                {
                    // The duress flag and finger number are written for every match, even when
                    // false or zero. The finger number goes as an int, which ParseReplyServerMatch
                    // reads with AsInt32.
                    msg.DataElements.Add(
                        (ushort)0x8000,
                        isDuress);
                }

                {
                    msg.DataElements.Add(
                        ReservedTagsEnum.FingerNumber,
                        fingerNumber);
                }
            }

            return msg;
        }

        /// <remarks>This method checks all of the error messages typically returned by the device and server.</remarks>
        public static bool IsErrorMessage(ProtocolMessage message)
        {
            // A null message counts as not an error rather than throwing.
            if (message == null)
            {
                return false;
            }

            // Only these four ids count as errors; ServerSiteKeyMissing and ServerSiteKeyInvalid
            // return false.
            if (message.MessageId == MessageIdTypes.InvalidRequest ||
                message.MessageId == MessageIdTypes.InvalidData ||
                message.MessageId == MessageIdTypes.OperationFailed ||
                message.MessageId == MessageIdTypes.UnknownMessage)
            {
                return true;
            }

            return false;
        }

        /// <remarks>When the errorMessage is an error message sent by the device then the details of the error
        /// can be retrieved with this message.</remarks>
        public static string GetErrorMessageDetails(ProtocolMessage errorMessage)
        {
            // Non-error messages, error messages without a 0x8000 element and elements whose value
            // is null all give an empty string. Only the first 0x8000 element is read.
            if (IsErrorMessage(errorMessage))
            {
                //  If there is a details tag, then return the contents
                var messageDetailsElement = errorMessage.DataElements.FirstOrDefault(x => x.Tag == 0x8000);
                if (messageDetailsElement != null &&
                    messageDetailsElement.Value != null)
                {
                    return messageDetailsElement.AsString();
                }

                return string.Empty;
            }

            return string.Empty;
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SEND ENROLLED PRINT.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static void ParseSendEnrolledPrint(
            ProtocolMessage response,
            out bool pending,
            out Guid userID,
            out byte fingerNumber,
            out byte[] printTemplate,
            out Bitmap printImage)
        {
            // Outputs get defaults first because C# requires every out parameter to be assigned on
            // each normal return, including the early pending return.
            pending = false;
            userID = Guid.Empty;
            fingerNumber = 0;
            printTemplate = null;
            printImage = null;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            // The empty check comes before the message id check, so an empty reply of any id is
            // reported as pending rather than rejected.
            if (response.DataElements == null || response.DataElements.Count == 0)
            {
                pending = true;
                return;
            }

            if (response.MessageId == MessageIdTypes.SendEnrolledPrint)
            {
                // Each tag is looked up by its first occurrence; later duplicates are ignored.
                var responseUserID = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.UserId);
                var responseFingerNumber = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.FingerNumber);
                var responsePrintTemplate = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.PrintTemplate);
                var responseFingerprintImage = response.DataElements.FirstOrDefault(x => x.Tag == 0x8000);

                //  Check the User ID.
                if (responseUserID != null && responseUserID.Value.Length == Constants.GuidByteArraySize)
                {
                    userID = responseUserID.AsGuid();
                }
                else
                {
                    // Reached when the UserId element is missing or its value length differs from
                    // Constants.GuidByteArraySize.
                    throw new MessageFormatException(Properties.Resource.UserIDInvalidTagException);
                }

                //  Check the Finger Number
                if (responseFingerNumber != null && responseFingerNumber.Value.Length == sizeof(byte))
                {
                    // The byte is taken straight from Value after the length check has shown it
                    // holds exactly one byte; a missing or longer element throws below.
                    fingerNumber = responseFingerNumber.Value[0];
                }
                else
                {
                    throw new MessageFormatException(Properties.Resource.FingerNumberInvalidTagException);
                }

                //  The print template may or may not be included in the response
                if (responsePrintTemplate != null)
                {
                    // The template bytes are returned as stored in the element; a missing template
                    // leaves printTemplate null.
                    printTemplate = responsePrintTemplate.Value;
                }

                //  Parse the image data
                if (responseFingerprintImage != null)
                {
                    // The stream is not disposed here: GDI+ needs a Bitmap's source stream to stay
                    // open for the bitmap's lifetime, so closing it early would break later use of
                    // printImage. Image bytes the Bitmap constructor cannot decode make it throw
                    // ArgumentException.
                    var ms = new MemoryStream(responseFingerprintImage.Value);
                    printImage = new Bitmap(ms);
                }
            }
            else
            {
                // A non-empty reply with another id throws MessageException, a different type from
                // the MessageFormatException used for bad tags.
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SEND WRITE CARD DATA.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static void ParseSendWriteCardData(
            ProtocolMessage response,
            out bool pending,
            out string cardSerialNumber)
        {
            // Same pending rule as ParseSendEnrolledPrint: an empty reply is pending whatever its
            // id.
            pending = false;
            cardSerialNumber = null;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            if (response.DataElements == null || response.DataElements.Count == 0)
            {
                pending = true;
                return;
            }

            if (response.MessageId == MessageIdTypes.SendWriteCardData)
            {
                // In a non-empty reply the serial number is required, and a missing 0x8000 throws.
                var responseCardSerialNumber = response.DataElements.FirstOrDefault(x => x.Tag == 0x8000);

                //  Check the Card Serial Number
                if (responseCardSerialNumber != null)
                {
                    cardSerialNumber = responseCardSerialNumber.AsString();
                }
                else
                {
                    throw new MessageFormatException(Properties.Resource.CardSerialNumberInvalidTagException);
                }
            }
            else
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SEND TIME.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static void ParseSendTime(ProtocolMessage response, out DateTime? theTime)
        {
            // Unlike the card and print parsers, an empty reply here is not pending but a
            // missing-timestamp error.
            theTime = null;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            if (response.DataElements == null || response.DataElements.Count == 0)
            {
                throw new MessageFormatException(string.Format(
                    Properties.Resource.RequiredTagMissingException,
                    Properties.Resource.RequiredTagTimestamp));
            }

            if (response.MessageId == MessageIdTypes.SendTime)
            {
                var timeResponse = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.Timestamp);

                if (timeResponse == null)
                {
                    throw new MessageFormatException(string.Format(
                        Properties.Resource.RequiredTagMissingException,
                        Properties.Resource.RequiredTagTimestamp));
                }

                // The timestamp must be exactly sizeof(ushort) plus five single bytes, 2 + 5 = 7
                // bytes; a null value or any other size throws before AsDateTime is called.
                if (timeResponse.Value == null ||
                    timeResponse.Value.Length != sizeof(ushort) + sizeof(byte) + sizeof(byte) + sizeof(byte) + sizeof(byte) + sizeof(byte))
                {
                    throw new MessageFormatException(Properties.Resource.TimestampTagInvalidValueException);
                }

                theTime = timeResponse.AsDateTime();
            }
            else
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="ArgumentException">Thrown when <paramref name="response"/> is not a SEND CARD TYPE.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static IEnumerable<DeviceCardType> ParseSendCardType(ProtocolMessage response)
        {
            // A wrong id throws ArgumentException here, where the SEND TIME and card info parsers
            // throw MessageException.
            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            if (response.MessageId != MessageIdTypes.SendCardType)
            {
                throw new ArgumentException(Properties.Resource.ResponseNotTypeSendCardTypeException);
            }

            var cardTypes = new List<DeviceCardType>();

            foreach (var data in response.DataElements)
            {
                // Every top-level element must use 0x8000; one stray element fails the whole
                // parse, whereas ParseSendOperator skips such elements.
                if (data.Tag != 0x8000)
                {
                    // No tag name is passed in, and Replace removes the space that the empty
                    // argument can leave before a period.
                    throw new MessageFormatException(string
                        .Format(Properties.Resource.RequiredTagMissingException, string.Empty)
                        .Replace(" .", "."));
                }

                var cardTypeData = data.AsProtocolData();

                var cardType = new DeviceCardType();
                // The card type is added before its fields are read, so a composite with no
                // recognised tags still produces a DeviceCardType with default values; unknown
                // inner tags are ignored.
                cardTypes.Add(cardType);

                foreach (var _data in cardTypeData)
                {
                    switch (_data.Tag)
                    {
                        case 0x8000:
                            cardType.CardTypeId = _data.AsGuid();
                            break;

                        case 0x8001:
                            cardType.Name = _data.AsString();
                            break;

                        case 0x8002:
                            cardType.Size = _data.AsInt32();
                            break;

                        case 0x8003:
                            cardType.BlockSize = _data.AsInt32();
                            break;
                    }
                }
            }

            return cardTypes;
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="ArgumentException">Thrown when <paramref name="response"/> is not a SEND CARD LAYOUT.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static IEnumerable<DeviceCardLayout> ParseSendCardLayout(ProtocolMessage response)
        {
            // Same structure as ParseSendCardType: null throws, a wrong id throws
            // ArgumentException, and any top-level tag other than 0x8000 throws
            // MessageFormatException.
            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            if (response.MessageId != MessageIdTypes.SendCardLayout)
            {
                throw new ArgumentException(Properties.Resource.ResponseNotTypeSendCardTypeException);
            }

            var cardLayouts = new List<DeviceCardLayout>();

            foreach (var data in response.DataElements)
            {
                if (data.Tag != 0x8000)
                {
                    throw new MessageFormatException(string
                        .Format(Properties.Resource.RequiredTagMissingException, string.Empty)
                        .Replace(" .", "."));
                }

                var cardTypeData = data.AsProtocolData();

                var cardLayout = new DeviceCardLayout();
                cardLayouts.Add(cardLayout);

                foreach (var _data in cardTypeData)
                {
                    switch (_data.Tag)
                    {
                        case 0x8000:
                            cardLayout.CardLayoutID = _data.AsGuid();
                            break;

                        case 0x8001:
                            cardLayout.CardTypeID = _data.AsGuid();
                            break;

                        case 0x8002:
                            cardLayout.CreatedOn = _data.AsDateTime();
                            break;

                        case 0x8003:
                            // Optional fields absent from the composite keep the values a new
                            // DeviceCardLayout starts with; AdminBlockKey takes the raw value
                            // bytes without conversion.
                            cardLayout.AdminBlockStart = _data.AsInt32();
                            break;

                        case 0x8004:
                            cardLayout.AdminBlockKey = _data.Value;
                            break;

                        case 0x8005:
                            cardLayout.SiteCode = _data.AsString();
                            break;

                        case 0x8006:
                            cardLayout.ExpiresOn = _data.AsDateTime();
                            break;
                    }
                }
            }

            return cardLayouts;
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SERVER MATCH RESPONSE.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static void ParseReplyServerMatch(ProtocolMessage response, 
            out int? matchResult,
            out User userData)
        {
            // The duress flag and finger number are parsed and discarded, so this overload has the
            // same checks and exceptions as the five-parameter one.
            bool? isDuress;
            int? fingerNumber;

            ParseReplyServerMatch(response, out matchResult, out userData, out isDuress, out fingerNumber);
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SERVER MATCH RESPONSE.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static void ParseReplyServerMatch(ProtocolMessage response, 
            out int? matchResult,
            out User userData, out bool? isDuress, out int? fingerNumber)
        {
            // isDuress and fingerNumber are not set here; every path that returns normally assigns
            // them below, and the other paths throw.
            matchResult = null;
            userData = null;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            if (response.MessageId == MessageIdTypes.Reply_N_ServerMatch)
            {
                //  Initialize the output parameters
                userData = new User();

                //  Check for the required/optional User data message tags
                ProtocolData matchResultResponse = null;
                ProtocolData userIDResponse = null;
                ProtocolData userPanelIDResponse = null;
                ProtocolData firstNameResponse = null;
                ProtocolData lastNameResponse = null;
                ProtocolData duressFlagResponse = null;
                ProtocolData fingerNumberResponse = null;

                // A single pass records each recognised tag; when a tag appears twice the later
                // element wins, unlike the FirstOrDefault lookups in other parsers. Unknown tags
                // are ignored.
                foreach (var element in response.DataElements)
                {
                    switch (element.Tag)
                    {
                        case (ushort)ReservedTagsEnum.Status:
                            matchResultResponse = element;
                            break;

                        case (ushort)ReservedTagsEnum.UserId:
                            userIDResponse = element;
                            break;

                        case (ushort)ReservedTagsEnum.PanelID:
                            userPanelIDResponse = element;
                            break;

                        case (ushort)ReservedTagsEnum.FirstName:
                            firstNameResponse = element;
                            break;

                        case (ushort)ReservedTagsEnum.LastName:
                            lastNameResponse = element;
                            break;

                        case 0x8000:
                            duressFlagResponse = element;
                            break;

                        case (ushort)ReservedTagsEnum.FingerNumber:
                            fingerNumberResponse = element;
                            break;
                    }
                }

                //  If the match result is not available then parsing fails.
                if (matchResultResponse == null)
                {
                    throw new MessageFormatException(string.Format(
                        Properties.Resource.RequiredTagMissingException,
                        Properties.Resource.RequiredTagServerMatchResult));
                }

                //  But if it is available, it must be ok.
                try
                {
                    // Any exception from AsInt32 becomes MessageFormatException, so a bad status
                    // only surfaces as the documented exception type.
                    matchResult = matchResultResponse.AsInt32();
                }
                catch
                {
                    throw new MessageFormatException(Properties.Resource.ServerMatchResultTagInvalidException);
                }

                // A missing duress flag means false and a missing finger number means 0, so both
                // outputs hold a value after a successful parse.
                if (duressFlagResponse == null)
                {
                    isDuress = false;
                }
                else
                {
                    isDuress = duressFlagResponse.AsBool();
                }

                if (fingerNumberResponse == null)
                {
                    fingerNumber = 0;
                }
                else
                {
                    fingerNumber = fingerNumberResponse.AsInt32();
                }

                if (userIDResponse != null)
                {
                    // The user id is optional, but when present it must be exactly
                    // Constants.GuidByteArraySize bytes long; otherwise the parse throws.
                    if (userIDResponse.Value.Length == Constants.GuidByteArraySize)
                    {
                        userData.Id = userIDResponse.AsGuid();
                    }
                    else
                    {
                        throw new MessageFormatException(Properties.Resource.UserIDInvalidTagException);
                    }
                }

                // Name and panel fields are taken only when both the element and its value are
                // non-null; a missing field leaves the User's own default.
                if (userPanelIDResponse != null && userPanelIDResponse.Value != null)
                {
                    userData.PanelUserID = userPanelIDResponse.AsString();
                }

                if (firstNameResponse != null && firstNameResponse.Value != null)
                {
                    userData.FirstName = firstNameResponse.AsString();
                }

                if (lastNameResponse != null && lastNameResponse.Value != null)
                {
                    userData.LastName = lastNameResponse.AsString();
                }
            }
            else
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }
        }

        public static ProtocolMessage ClearLog()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.ClearLog };
        }

        public static ProtocolMessage BeginRecycleCard()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.BeginRecycleCard };
        }

        public static ProtocolMessage EndRecycleCard()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.EndRecycleCard };
        }

        public static ProtocolMessage GetRecycleCard()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.GetRecycleCard };
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SEND RECYCLE CARD.</exception>
        public static void ParseSendRecycleCard(
            ProtocolMessage response,
            out bool pending,
            out Guid? cardType,
            out string serialNumber)
        {
            // Defaults: not pending, no card type, and an empty serial number rather than null.
            pending = false;
            cardType = null;
            serialNumber = string.Empty;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            // Both lookups run before the id check, but their results are used only after the
            // checks below pass.
            var cardTypeData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8000);
            var serialNumberData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8001);

            // The id is checked before emptiness, so an empty reply with another id throws instead
            // of reporting pending, the reverse of ParseSendEnrolledPrint.
            if (response.MessageId != MessageIdTypes.SendRecycleCard)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            if (response.DataElements == null || response.DataElements.Count == 0)
            {
                pending = true;
                return;
            }

            // A card type whose length differs from Constants.GuidByteArraySize throws; a missing
            // one leaves cardType null.
            if (cardTypeData != null)
            {
                //  Check the Card Type ID
                if (cardTypeData.Value.Length == Constants.GuidByteArraySize)
                {
                    cardType = cardTypeData.AsGuid();
                }
                else
                {
                    throw new MessageFormatException(Properties.Resource.CardTypeInvalidTagException);
                }
            }

            // A serial element with a null value is skipped, leaving the empty-string default.
            if (serialNumberData != null)
            {
                //  Check the Card Serial Number
                if (serialNumberData.Value != null)
                {
                    serialNumber = serialNumberData.AsString();
                }
            }
        }

        public static ProtocolMessage BeginReadCardInfo()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.BeginReadCardInfo };
        }

        public static ProtocolMessage EndReadCardInfo()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.EndReadCardInfo };
        }

        public static ProtocolMessage GetReadCardInfo()
        {
            return new ProtocolMessage() { MessageId = MessageIdTypes.GetReadCardInfo };
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SEND READ CARD INFO.</exception>
        public static void ParseSendReadCardInfo(
            ProtocolMessage response,
            out bool pending,
            out Guid? cardType,
            out string serialNumber)
        {
            // Same rules, check order and tags as ParseSendRecycleCard, with the card type at
            // 0x8000 and the serial number at 0x8001; only the expected message id differs.
            pending = false;
            cardType = null;
            serialNumber = string.Empty;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            var cardTypeData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8000);
            var serialNumberData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8001);

            if (response.MessageId != MessageIdTypes.SendReadCardInfo)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            if (response.DataElements == null || response.DataElements.Count == 0)
            {
                pending = true;
                return;
            }

            if (cardTypeData != null)
            {
                //  Check the CardTypeID.
                if (cardTypeData.Value.Length == Constants.GuidByteArraySize)
                {
                    cardType= cardTypeData.AsGuid();
                }
                else
                {
                    throw new MessageFormatException(Properties.Resource.CardTypeInvalidTagException);
                }
            }

            if (serialNumberData != null)
            {
                //  Check the Card Serial Number
                if (serialNumberData.Value != null)
                {
                    serialNumber = serialNumberData.AsString();
                }
            }
        }

        /// <summary>
        /// The flag is written as a bool under 0x8000 whether true or false.
        /// </summary>
        public static ProtocolMessage BeginReadCardData(bool getPrintTemplates)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.BeginReadCardData };

            msg.DataElements.Add((ushort)0x8000, getPrintTemplates);

            return msg;
        }

        public static ProtocolMessage EndReadCardData()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.EndReadCardData };

            return msg;
        }

        public static ProtocolMessage GetReadCardData()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetReadCardData };

            return msg;
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SEND CARD DATA.</exception>
        public static void ParseSendReadCardData(
            ProtocolMessage response,
            out bool pending,
            out Guid userID,
            out string panelID,
            out string firstName,
            out string lastName,
            out List<byte[]> userPrints,
            out Guid? cardType,
            out DateTime? cardIssueDate,
            out DateTime? cardExpirationDate,
            out string siteID,
            out byte securityFlags,
            out string cardSerialNumber)
        {
            // Strings default to empty, nullable values to null, the flags to 0 and userPrints to
            // null, so absent fields never leave an output unassigned.
            pending = false;
            userID = Guid.Empty;
            panelID = string.Empty;
            firstName = string.Empty;
            lastName = string.Empty;
            userPrints = null;
            cardType = null;
            cardIssueDate = null;
            cardExpirationDate = null;
            siteID = string.Empty;
            securityFlags = 0;
            cardSerialNumber = string.Empty;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            // Id first, then emptiness, the same order as the recycle and card info parsers.
            if (response.MessageId != MessageIdTypes.SendReadCardData)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            if (response.DataElements == null || response.DataElements.Count == 0)
            {
                pending = true;
                return;
            }

            // Every field uses a reserved tag and is optional; each is found by its first
            // occurrence.
            var userIDElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.UserId);
            var userPanelIDElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.PanelID);
            var firstNameElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.FirstName);
            var lastNameElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.LastName);
            var cardTypeElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.CardTypeID);
            var cardCreatedOnDateElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.CardCreatedOnDate);
            var cardExpiresOnDateElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.CardExpiresOnDate);
            var siteCodeElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.SiteCode);
            var securityFlagsElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.SecurityFlags);
            var cardSerialElement = response.DataElements.FirstOrDefault(x => x.Tag == (ushort)ReservedTagsEnum.CardSerialNumber);

            // The user id is length-checked before conversion; the other fields are converted as
            // found.
            if (userIDElement != null)
            {
                //  Check the User ID.
                if (userIDElement.Value.Length == Constants.GuidByteArraySize)
                {
                    userID = userIDElement.AsGuid();
                }
                else
                {
                    throw new MessageFormatException(Properties.Resource.UserIDInvalidTagException);
                }
            }

            if (userPanelIDElement != null)
            {
                panelID = userPanelIDElement.AsString();
            }

            if (firstNameElement != null)
            {
                firstName = firstNameElement.AsString();
            }

            if (lastNameElement != null)
            {
                lastName = lastNameElement.AsString();
            }

            if (cardTypeElement != null)
            {
                cardType = cardTypeElement.AsGuid();
            }

            if (cardCreatedOnDateElement != null)
            {
                cardIssueDate = cardCreatedOnDateElement.AsDateTime();
            }

            if (cardExpiresOnDateElement != null)
            {
                cardExpirationDate = cardExpiresOnDateElement.AsDateTime();
            }

            if (siteCodeElement != null)
            {
                siteID = siteCodeElement.AsString();
            }

            // SecurityFlags is read as a single byte; a missing element leaves it 0.
            if (securityFlagsElement != null)
            {
                securityFlags = securityFlagsElement.AsByte();
            }

            if (cardSerialElement != null)
            {
                cardSerialNumber = cardSerialElement.AsString();
            }

            // Print templates may repeat, so FindAll collects every one of them in message order
            // instead of only the first.
            var printTemplateElements = response.DataElements.FindAll(x => x.Tag == (ushort)ReservedTagsEnum.PrintTemplate);

            if (printTemplateElements != null &&
                printTemplateElements.Count > 0)
            {
                // The list is created only when at least one template exists, so callers get null,
                // not an empty list, when none were sent.
                userPrints = new List<byte[]>();

                foreach(var printTemplateElement in printTemplateElements)
                {
                    userPrints.Add(printTemplateElement.Value);
                }
            }
        }

        /// <summary>
        /// Start the certificate validation process using the specified type. 
        /// </summary>
        /// <param name="validationType">Specifies the type of validation to perform.</param>
        /// <param name="rawCertificate">The DER/ASN.1 raw certificate bytes to validate.</param>
        /// <param name="timeout">The number of seconds to allow the operation to complete before exiting.</param>
        public static ProtocolMessage BeginCertificateValidation(
            byte validationType,
            byte[] rawCertificate,
            int timeout)
        {
            // The certificate is required, but validationType is passed through unchecked, unlike
            // the OCSP and CRL helpers, which choose the type byte themselves.
            if (rawCertificate == null)
            {
                throw new ArgumentNullException("rawCertificate");
            }

            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.BeginCertificateValidation };

            // Tags: 0x8000 the type byte, 0x8001 the certificate bytes, 0x8002 the timeout in
            // seconds as an int; ParseBeginCertificateValidation requires all three.
            msg.DataElements.Add((ushort)0x8000, validationType);
            msg.DataElements.Add((ushort)0x8001, rawCertificate);
            msg.DataElements.Add((ushort)0x8002, timeout);

            return msg;
        }

        /// <summary>
        /// Start the certificate validation process using OCSP. 
        /// </summary>
        /// <param name="rawCertificate">The DER/ASN.1 raw certificate bytes to validate.</param>
        /// <param name="timeout">The number of seconds to allow the operation to complete before exiting.</param>
        /// <param name="ocspUrl">The URL of the OCSP responder to use to check certificate validity.</param>
        /// <param name="checkCRLIfOCSPOffline">Specifies if the type of validation to perform should default to CRL if OCSP timesout or is offline.</param>
        public static ProtocolMessage BeginOCSPCertificateValidation(
            byte[] rawCertificate,
            int timeout,
            string ocspUrl,
            bool checkCRLIfOCSPOffline)
        {
            if (rawCertificate == null)
            {
                throw new ArgumentNullException("rawCertificate");
            }

            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.BeginCertificateValidation };

            // The type byte is 1 for OCSP alone and 2 for OCSP with CRL fallback; for example,
            // checkCRLIfOCSPOffline set to true sends 2.
            msg.DataElements.Add((ushort)0x8000, (byte)(checkCRLIfOCSPOffline ? 2 : 1));
            msg.DataElements.Add((ushort)0x8001, rawCertificate);
            msg.DataElements.Add((ushort)0x8002, timeout);

            // The responder URL is optional and goes under 0x8003 only when non-null; an empty
            // string is still written.
            if (ocspUrl != null)
            {
                msg.DataElements.Add((ushort)0x8003, ocspUrl);
            }

            return msg;
        }

        /// <summary>
        /// Start the certificate validation process using CRLs. 
        /// </summary>
        /// <param name="rawCertificate">The DER/ASN.1 raw certificate bytes to validate.</param>
        /// <param name="timeout">The number of seconds to allow the operation to complete before exiting.</param>
        public static ProtocolMessage BeginCRLCertificateValidation(
            byte[] rawCertificate,
            int timeout)
        {
            if (rawCertificate == null)
            {
                throw new ArgumentNullException("rawCertificate");
            }

            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.BeginCertificateValidation };

            // Type byte 3 follows the two OCSP values used by BeginOCSPCertificateValidation.
            msg.DataElements.Add((ushort)0x8000, (byte)3);
            msg.DataElements.Add((ushort)0x8001, rawCertificate);
            msg.DataElements.Add((ushort)0x8002, timeout);

            return msg;
        }

        /// <summary>
        /// Cancel the certificate validation process.
        /// </summary>
        public static ProtocolMessage EndCertificateValidation()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.EndCertificateValidation };

            return msg;
        }

        /// <summary>
        /// Returns the status of the certificate validation process.
        /// </summary>
        public static ProtocolMessage GetCertificateValidationResult()
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.GetCertificateValidationResult };

            return msg;
        }

        /// <summary>
        /// result always goes first under 0x8000 as an Int32; the OCSP block 0x8001 to 0x8004 and
        /// the SCVP block 0x8005 to 0x8008 follow only for non-null inputs.
        /// </summary>
        public static ProtocolMessage SendCertificateValidationResult(
            CertificateValidationResult result,
            OcspStatus ocspResult,
            ScvpStatus scvpResult)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendCertificateValidationResult };

            msg.DataElements.Add((ushort)0x8000, (Int32)result);

            // For a non-null OCSP result both status fields are always written, which is what
            // ParseSendCertificateValidationResult needs before it rebuilds an OcspStatus; reason
            // and time are optional.
            if (ocspResult != null)
            {
                msg.DataElements.Add((ushort)0x8001, (Int32)ocspResult.ResponseStatus);
                msg.DataElements.Add((ushort)0x8002, (Int32)ocspResult.CertificateStatus);
                if (ocspResult.RevocationReason != null)
                {
                    msg.DataElements.Add((ushort)0x8003, (Int32)ocspResult.RevocationReason.Value);
                }

                if (ocspResult.RevocationTime != null)
                {
                    msg.DataElements.Add((ushort)0x8004, ocspResult.RevocationTime.Value);
                }
            }

            // SCVP strings are left out when null or empty, so an empty error string and a null
            // one produce the same message.
            if (scvpResult != null)
            {
                if (scvpResult.CheckStatus != null)
                {
                    msg.DataElements.Add((ushort)0x8005, scvpResult.CheckStatus.Value);
                }

                if (!string.IsNullOrEmpty(scvpResult.ValidationError))
                {
                    msg.DataElements.Add((ushort)0x8006, scvpResult.ValidationError);
                }

                if (!string.IsNullOrEmpty(scvpResult.SslError))
                {
                    msg.DataElements.Add((ushort)0x8007, scvpResult.SslError);
                }

                if (!string.IsNullOrEmpty(scvpResult.ServerError))
                {
                    msg.DataElements.Add((ushort)0x8008, scvpResult.ServerError);
                }
            }

            return msg;
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="response"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="response"/> is not a SEND CERTIFICATE VALIDATION RESULT.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="response"/> does not contain expected tags.</exception>
        public static void ParseSendCertificateValidationResult(
            ProtocolMessage response,
            out CertificateValidationResult result,
            out OcspStatus ocspResult,
            out ScvpStatus scvpResult)
        {
            // Outputs start as Unknown and null so that every path assigns them.
            result = CertificateValidationResult.Unknown;
            ocspResult = null;
            scvpResult = null;

            if (response == null)
            {
                throw new ArgumentNullException("response");
            }

            if (response.MessageId != MessageIdTypes.SendCertificateValidationResult)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            // 0x8000 is the only required tag. Its int is cast straight to the enum, and in C# an
            // int outside the declared members still converts.
            var resultData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8000);
            if (resultData == null)
            {
                throw new MessageFormatException(string.Format(
                    Properties.Resource.RequiredTagMissingException,
                    "0x8000"));
            }

            result = (CertificateValidationResult)resultData.AsInt32();

            var ocspResponseStatusData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8001);
            var ocspCertificateStatusData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8002);
            var ocspRevocationReasonData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8003);
            var ocspRevocationTimeData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8004);

            // An OcspStatus is created only when both 0x8001 and 0x8002 are present; a reason or
            // time found without them is ignored.
            if ((ocspResponseStatusData != null) &&
                (ocspCertificateStatusData != null))
            {
                ocspResult = new OcspStatus();
                ocspResult.ResponseStatus = (OcspResponseStatus)ocspResponseStatusData.AsInt32();
                ocspResult.CertificateStatus = (OcspCertificateStatus)ocspCertificateStatusData.AsInt32();
                if (ocspRevocationReasonData != null)
                {
                    ocspResult.RevocationReason = (CrlReason)ocspRevocationReasonData.AsInt32();
                }
                if (ocspRevocationTimeData != null)
                {
                    ocspResult.RevocationTime = ocspRevocationTimeData.AsDateTime();
                }
            }

            var scvpCheckStatusData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8005);
            var scvpValidationErrorData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8006);
            var scvpSslErrorData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8007);
            var scvpServerErrorData = response.DataElements.FirstOrDefault(x => x.Tag == 0x8008);

            // Any one of the four SCVP tags is enough to make scvpResult non-null; fields whose
            // tags are absent are not set.
            if (scvpCheckStatusData != null)
            {
                scvpResult = new ScvpStatus();
                scvpResult.CheckStatus = scvpCheckStatusData.AsInt32();
            }

            if (scvpValidationErrorData != null)
            {
                if (scvpResult == null) scvpResult = new ScvpStatus();
                scvpResult.ValidationError = scvpValidationErrorData.AsString();
            }

            if (scvpSslErrorData != null)
            {
                if (scvpResult == null) scvpResult = new ScvpStatus();
                scvpResult.SslError = scvpSslErrorData.AsString();
            }

            if (scvpServerErrorData != null)
            {
                if (scvpResult == null) scvpResult = new ScvpStatus();
                scvpResult.ServerError = scvpServerErrorData.AsString();
            }
        }

        /// <exception cref="ArgumentNullException">Thrown when <paramref name="msg"/> is null.</exception>
        /// <exception cref="MessageException">Thrown when <paramref name="msg"/> is not a Begin Certificate Validation message.</exception>
        /// <exception cref="MessageFormatException">Thrown when <paramref name="msg"/> does not contain expected tags.</exception>
        public static void ParseBeginCertificateValidation(
            ProtocolMessage msg,
            out byte validationType,
            out byte[] rawCertificate,
            out int timeout,
            out string ocspUrl)
        {
            // Defaults, including a 30-second timeout, are set first; a successful parse
            // overwrites type, certificate and timeout, since all three tags are required.
            validationType = 0;
            rawCertificate = null;
            timeout = 30;
            ocspUrl = null;

            if (msg == null)
            {
                throw new ArgumentNullException("msg");
            }

            if (msg.MessageId != MessageIdTypes.BeginCertificateValidation)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            // All three required tags are checked before any value is converted, so a missing tag
            // throws before any output changes.
            var validationTypeData = msg.DataElements.FirstOrDefault(x => x.Tag == 0x8000);
            if (validationTypeData == null)
            {
                throw new MessageFormatException(string.Format(
                    Properties.Resource.RequiredTagMissingException,
                    "0x8000"));
            }

            var rawCertificateData = msg.DataElements.FirstOrDefault(x => x.Tag == 0x8001);
            if (rawCertificateData == null)
            {
                throw new MessageFormatException(string.Format(
                    Properties.Resource.RequiredTagMissingException,
                    "0x8001"));
            }

            var validationTimeoutData = msg.DataElements.FirstOrDefault(x => x.Tag == 0x8002);
            if (validationTimeoutData == null)
            {
                throw new MessageFormatException(string.Format(
                    Properties.Resource.RequiredTagMissingException,
                    "0x8002"));
            }

            // validationType is read as a byte, matching the byte written by the three Begin
            // helpers; rawCertificate is the element's own value array.
            validationType = validationTypeData.AsByte();
            rawCertificate = rawCertificateData.Value;
            timeout = validationTimeoutData.AsInt32();

            var ocspUrlData = msg.DataElements.FirstOrDefault(x => x.Tag == 0x8003);
            if (ocspUrlData != null)
            {
                ocspUrl = ocspUrlData.AsString();
            }
        }

        /// <summary>
        /// Fetch all available activity logs.
        /// </summary>
        public static ProtocolMessage GetLogs()
        {
            // Every public overload forwards to _GetLogs, passing null for the arguments it does
            // not take and false for removal.
            return _GetLogs(null, null, null, false);
        }

        public static ProtocolMessage GetLogs(string logFileName)
        {
            return _GetLogs(logFileName, null, null, false);
        }

        public static ProtocolMessage GetLogs(string logFileName, int maxResults)
        {
            return _GetLogs(logFileName, maxResults, null, false);
        }

        public static ProtocolMessage GetLogs(string logFileName, int maxResults, int startingActivityId)
        {
            return _GetLogs(logFileName, maxResults, startingActivityId, false);
        }

        public static ProtocolMessage GetLogs(string logFileName, int maxResults, int startingActivityId, bool removeSentLogs)
        {
            return _GetLogs(logFileName, maxResults, startingActivityId, removeSentLogs);
        }

        /// <exception cref="ArgumentOutOfRangeException">Thrown when logFileName is not "E" or "M" or maxResults is zero or less
        /// or startingActivityId is less than zero.</exception>
        private static ProtocolMessage _GetLogs(string logFileName, int? maxResults, int? startingActivityId, bool removeSentLogs)
        {
            // Validation and the count and start elements apply only when a log file name is
            // given. For example, GetLogs("", 0, -1) throws nothing and sends no elements, while
            // GetLogs("E", 0) throws for maxResults.
            var msg = new ProtocolMessage();
            msg.MessageId = MessageIdTypes.GetLogs;

            if (!string.IsNullOrEmpty(logFileName))
            {
                // Only the exact strings "E" and "M" are accepted; the comparison is
                // case-sensitive, so "e" throws.
                if (logFileName != "E" &&
                    logFileName != "M")
                {
                    throw new ArgumentOutOfRangeException("logFileName");
                }

                msg.DataElements.Add((ushort)0x8000, logFileName);

                if (maxResults != null)
                {
                    // maxResults must be at least 1, while startingActivityId may be 0.
                    if (maxResults.Value <= 0)
                    {
                        throw new ArgumentOutOfRangeException("maxResults");
                    }

                    msg.DataElements.Add((ushort)0x8001, maxResults.Value);
                }

                if (startingActivityId != null)
                {
                    if (startingActivityId.Value < 0)
                    {
                        throw new ArgumentOutOfRangeException("startingActivityId");
                    }

                    msg.DataElements.Add((ushort)0x8002, startingActivityId.Value);
                }
            }

            // The remove flag does not depend on the file name and is written only when true.
            if (removeSentLogs)
            {
                msg.DataElements.Add((ushort)0x8003, removeSentLogs);
            }

            return msg;
        }

        /// <summary>
        /// Package id, product id and binary go under 0x8000, 0x8001 and 0x8003; the state goes
        /// under 0x8004 only when it is neither null nor empty.
        /// </summary>
        public static ProtocolMessage SendPackageBinary(Guid packageId, Guid productId, byte[] packageBinary, string packageState)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.SendPackageBinary };

            msg.DataElements.Add((ushort)0x8000, packageId);
            msg.DataElements.Add((ushort)0x8001, productId);
            msg.DataElements.Add((ushort)0x8003, packageBinary);

            if (!string.IsNullOrEmpty(packageState))
            {
                msg.DataElements.Add((ushort)0x8004, packageState);
            }

            return msg;
        }

        /// <summary>
        /// syncAll is always written under 0x8000, whether true or false.
        /// </summary>
        public static ProtocolMessage RequestDeviceSync(bool syncAll)
        {
            var msg = new ProtocolMessage() { MessageId = MessageIdTypes.RequestDeviceSync };

            msg.DataElements.Add((ushort)0x8000, syncAll);

            return msg;
        }

        /// <summary>
        /// Forwards with a null site key, which leaves the ServerSiteKey element out.
        /// </summary>
        public static ProtocolMessage SendCapabilities(IDictionary<string, string> capabilities)
        {
            return SendCapabilities(capabilities, null);
        }

        /// <summary>
        /// The site key, when given, is written first, then one 0x8000 composite per pair holding
        /// the key at 0x8000 and the value at 0x8001, in the dictionary's enumeration order.
        /// </summary>
        public static ProtocolMessage SendCapabilities(IDictionary<string, string> capabilities, byte[] siteKey)
        {
            var msg = new ProtocolMessage();
            msg.MessageId = MessageIdTypes.SendCapabilities;

            if (siteKey != null)
            {
                msg.DataElements.Add(ReservedTagsEnum.ServerSiteKey, siteKey);
            }

            if (capabilities != null)
            {
                foreach (var pair in capabilities)
                {
                    var dataElement = new ProtocolDataCollection()
                        .Add((ushort)0x8000, pair.Key)
                        .Add((ushort)0x8001, pair.Value);

                    msg.DataElements.Add((ushort)0x8000, dataElement);
                }
            }

            return msg;
        }

        public static ProtocolMessage GetCapabilities()
        {
            return GetCapabilities(null);
        }

        /// <summary>
        /// A null site key gives a message with only the id.
        /// </summary>
        public static ProtocolMessage GetCapabilities(byte[] siteKey)
        {
            var msg = new ProtocolMessage();
            msg.MessageId = MessageIdTypes.GetCapabilities;

            if (siteKey != null)
            {
                msg.DataElements.Add(ReservedTagsEnum.ServerSiteKey, siteKey);
            }


            return msg;
        }

        /// <summary>
        /// Accepts a message of any id and reads only 0x8000 composites. A composite missing its
        /// key or value stores an empty string for it, and the indexer lets a later duplicate key
        /// replace an earlier one; for example, two pairs with key "A" leave only the second value.
        /// </summary>
        public static IDictionary<string, string> ParseSendCapabilities(ProtocolMessage message)
        {
            var capabilities = new Dictionary<string, string>() as IDictionary<string, string>;

            foreach (var element in message.DataElements)
            {
                if (element.Tag == 0x8000)
                {
                    var _element = element.AsProtocolData();
                    var key = string.Empty;
                    var value = string.Empty;

                    foreach (var __element in _element)
                    {
                        if (__element.Tag == 0x8000)
                        {
                            key = __element.AsString();
                        }
                        else if (__element.Tag == 0x8001)
                        {
                            value = __element.AsString();
                        }
                    }

                    capabilities[key] = value;
                }
            }

            return capabilities;
        }

        /// <summary>
        /// Items are grouped by UserId, so one user's items end up in one composite even when they
        /// are scattered in the input. Each composite starts with the user id at 0x8000, followed
        /// by one 0x8001 composite per item; request must be non-null.
        /// </summary>
        public static ProtocolMessage SendUserMetadata(ISendUserMetadataRequest request)
        {
            var msg = new ProtocolMessage();
            msg.MessageId = MessageIdTypes.SendUserMetadata;

            if (request.UserMetadata != null)
            {
                foreach (var userMeta in request.UserMetadata.GroupBy(x => x.UserId))
                {
                    var sentMeta = false;

                    var userData = new ProtocolDataCollection();
                    userData.Add((ushort)0x8000, userMeta.Key);

                    foreach (var meta in userMeta)
                    {
                        sentMeta = true;

                        var metaData = new ProtocolDataCollection()
                            .Add((ushort)0x8000, meta.MetadataName)
                            .Add((ushort)0x8001, meta.Value)
                            .Add((ushort)0x8002, meta.UserMetaId)
                            .Add((ushort)0x8003, meta.ModifiedOn)
                            .Add((ushort)0x8004, meta.CreatedOn);
                        // Inside an item, 0x8000 to 0x8004 hold the name, value, item id, modified
                        // time and created time, the same tags ParseSendUserMetadata reads.
                        userData.Add((ushort)0x8001, metaData);
                    }

                    // A group is added to the message only when at least one item was written for
                    // it.
                    if (sentMeta)
                    {
                        msg.DataElements.Add((ushort)0x8000, userData);
                    }
                }
            }

            return msg;
        }

        /// <summary>
        /// Per-user requests come first as 0x8000 composites, then the names requested for every
        /// user as plain 0x8001 strings at the top level.
        /// </summary>
        public static ProtocolMessage GetUserMetadata(IGetUserMetadataRequest request)
        {
            var msg = new ProtocolMessage();
            msg.MessageId = MessageIdTypes.GetUserMetadata;

            //  Add the user specific requests
            if (request.UserSpecificMeta != null)
            {
                foreach (var metaForUser in request.UserSpecificMeta)
                {
                    // A user whose name list is null or empty contributes no composite; names
                    // inside a user's list are written without the null or empty check used for
                    // the global names below.
                    if (metaForUser.Value != null)
                    {
                        var sentMeta = false;

                        var userData = new ProtocolDataCollection();
                        userData.Add((ushort)0x8000, metaForUser.Key);

                        foreach (var meta in metaForUser.Value)
                        {
                            sentMeta = true;
                            userData.Add((ushort)0x8001, meta);
                        }

                        if (sentMeta)
                        {
                            msg.DataElements.Add((ushort)0x8000, userData);
                        }
                    }
                }
            }

            //  Add the global requests
            if (request.MetaForAllUsers != null)
            {
                foreach (var meta in request.MetaForAllUsers)
                {
                    // Null or empty global names are skipped.
                    if (!string.IsNullOrEmpty(meta))
                    {
                        msg.DataElements.Add((ushort)0x8001, meta);
                    }
                }
            }

            return msg;
        }

        public static ProtocolMessage GetUserMetadata(IEnumerable<string> request)
        {
            // An ICollection is used as given; any other sequence is copied into a List first, so
            // it is enumerated once here. A null request makes the List constructor throw
            // ArgumentNullException.
            var enumerated = request as ICollection<string> ?? new List<string>(request);

            return GetUserMetadata(new GetUserMetadataRequest
            {
                MetaForAllUsers = enumerated
            });
        }

        /// <summary>
        /// Both collections stay null unless a matching element appears, so a message with no
        /// elements returns a request whose two members are null.
        /// </summary>
        public static IGetUserMetadataRequest ParseGetUserMetadata(ProtocolMessage message)
        {
            if (message.MessageId != MessageIdTypes.GetUserMetadata)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            var request = new GetUserMetadataRequest();

            foreach (var elem in message.DataElements)
            {
                switch (elem.Tag)
                {
                    case 0x8000:
                        if (request.UserSpecificMeta == null)
                        {
                            request.UserSpecificMeta = new Dictionary<Guid, IEnumerable<string>>();
                        }

                        Guid? userId = null;
                        var metaNameList = new List<string>();

                        // Within a composite, a later 0x8000 overwrites an earlier user id, and
                        // each 0x8001 adds one name.
                        foreach (var dataElement in elem.AsProtocolData())
                        {
                            if (dataElement.Tag == 0x8000)
                            {
                                userId = dataElement.AsGuid();
                            }
                            else if (dataElement.Tag == 0x8001)
                            {
                                metaNameList.Add(dataElement.AsString());
                            }
                        }

                        // A composite without a user id is dropped, and Dictionary.Add throws
                        // ArgumentException when two composites name the same user.
                        if (userId != null &&
                            metaNameList != null)
                        {
                            request.UserSpecificMeta.Add(userId.Value, metaNameList);
                        }

                        break;

                    case 0x8001:
                        if (request.MetaForAllUsers == null)
                        {
                            request.MetaForAllUsers = new List<string>();
                        }

                        // Each top-level 0x8001 adds one name, in message order.
                        request.MetaForAllUsers.Add(elem.AsString());

                        break;
                }
            }

            return request;
        }

        /// <summary>
        /// Every user's items are flattened into one list, and the UserId on each item is what
        /// tells them apart.
        /// </summary>
        public static ISendUserMetadataRequest ParseSendUserMetadata(ProtocolMessage message)
        {
            if (message.MessageId != MessageIdTypes.SendUserMetadata)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            var request = new SendUserMetadataRequest();

            var userMetaList = new List<IMetadata>();
            request.UserMetadata = userMetaList;

            foreach (var elem in message.DataElements)
            {
                if (elem.Tag == 0x8000)
                {
                    Guid? userId = null;

                    foreach (var dataElement in elem.AsProtocolData())
                    {
                        var _userMetaList = new List<IMetadata>();

                        switch (dataElement.Tag)
                        {
                            case 0x8000:
                                userId = dataElement.AsGuid();
                                foreach (var umeta in _userMetaList)
                                {
                                    umeta.UserId = userId.Value;
                                }
                                break;

                            case 0x8001:
                                Metadata metaData = null;

                                metaData = new Metadata();
                                // An item gets the user id only when the 0x8000 user id element
                                // came before it in the same composite; SendUserMetadata writes
                                // the id first, so its messages meet this order. An item placed
                                // before the id has no UserId set here.
                                if (userId.HasValue)
                                {
                                    metaData.UserId = userId.Value;
                                }

                                foreach (var data in dataElement.AsProtocolData())
                                {
                                    switch (data.Tag)
                                    {
                                        case 0x8000:
                                            metaData.MetadataName = data.AsString();
                                            break;

                                        case 0x8001:
                                            metaData.Value = data.AsString();
                                            break;

                                        case 0x8002:
                                            metaData.UserMetaId = data.AsGuid();
                                            break;

                                        case 0x8003:
                                            metaData.ModifiedOn = data.AsDateTime();
                                            break;

                                        case 0x8004:
                                            metaData.CreatedOn = data.AsDateTime();
                                            break;
                                    }
                                }

                                // Every item needs a name element; one nameless item throws
                                // MessageDataInvalidException for the whole message.
                                if(metaData.MetadataName == null)
                                {
                                    throw new MessageDataInvalidException();
                                }

                                _userMetaList.Add(metaData);
                                break;
                        }

                        userMetaList.AddRange(_userMetaList);
                    }
                }
            }

            return request;
        }

        /// <summary>
        /// A null sequence gives a message with only the id; null names are skipped, but empty
        /// names are written.
        /// </summary>
        public static ProtocolMessage SendSupportedUserMetadata(IEnumerable<string> items)
        {
            var msg = new ProtocolMessage();
            msg.MessageId = MessageIdTypes.SendSupportedUserMetadata;

            if (items != null)
            {
                foreach (var metaName in items)
                {
                    if (metaName != null)
                    {
                        msg.DataElements.Add((ushort)0x8000, metaName);
                    }
                }
            }

            return msg;
        }

        /// <summary>
        /// Returns the 0x8000 strings in message order and ignores other tags; a message with none
        /// gives an empty list, not null.
        /// </summary>
        public static IEnumerable<string> ParseSendSupportedUserMetadata(ProtocolMessage message)
        {
            if (message.MessageId != MessageIdTypes.SendSupportedUserMetadata)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }

            var result = new List<string>();

            foreach (var elem in message.DataElements)
            {
                if (elem.Tag == 0x8000)
                {
                    result.Add(elem.AsString());
                }
            }

            return result;
        }

        public static ProtocolMessage GetSupportedUserMetadata()
        {
            return new ProtocolMessage()
            {
                MessageId = MessageIdTypes.GetSupportedUserMetadata
            };
        }

        /// <summary>
        /// Only checks the message id, returning normally for GetSupportedUserMetadata and throwing
        /// MessageException otherwise, since that request carries no data to read.
        /// </summary>
        public static void ParseGetSupportedUserMetadata(
            ProtocolMessage message)
        {
            if (message.MessageId != MessageIdTypes.GetSupportedUserMetadata)
            {
                throw new MessageException(Properties.Resource.ResponseMessageInvalidException);
            }
        }
    }
}

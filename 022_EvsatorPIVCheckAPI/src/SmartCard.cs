/*
 * Wraps one connected smart card: reading named data elements, unlocking with a PIN, checking that
 * the card is authentic and signing with on-card keys. Every operation goes through an IDataModel.
 * That model is either chosen with the Applet setter or detected on first use by the private
 * DataModel property, and Read also changes the model's selected container. GetCredential passes
 * every name from Elements through Read to build a CredentialData, and CardElement is the fixed
 * name/value/type record that Read returns.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Evsator.Application.Framework;
using Evsator.Commons.SmartCards;
using Container = Evsator.Commons.SmartCards.Container;
using Element = Evsator.Commons.SmartCards.Element;
using PivDataModel = Evsator.Commons.SmartCards.PivDataModel;

namespace Evsator.PIVCheckAPI
{
	internal class CardElement : ICardElement
	{
		private readonly string name;
		private readonly object value;
		private readonly ElementType type;

		internal CardElement(string name, object value, ElementType type)
		{
			this.name = name;
			this.value = value;
			this.type = type;
		}

		#region ICardElement Members

		public string Name
		{
			get { return name; }
		}

		public object Value
		{
			get { return value; }
		}

		public ElementType Type
		{
			get { return type; }
		}

		/// <summary>
		/// Example: a 3-byte Bytes element named "A.B" prints "A.B =&gt; 3 bytes". The Bytes case
		/// casts Value to byte[], which Read ensures by replacing Cbeff data with its raw bytes. An
		/// unknown type yields an empty string.
		/// </summary>
		public override string ToString()
		{
			switch (Type)
			{
                case ElementType.Bytes:
					return Name + " => " + ((byte[]) Value).Length + " bytes";
				case ElementType.DateTime:
					return Name + " => " + Value;
				case ElementType.Empty:
					return Name + " => [empty]";
				case ElementType.Image:
					return Name + " => [image]";
				case ElementType.String:
                    return Name + " => " + Value;
				default:
					return "";
			}
		}

		#endregion
	}

	internal class SmartCard : ISmartCard
	{
		private ICard card;
		private IDataModel dataModel;

		/// <summary>
		/// Opens a card transaction as soon as the wrapper is created, before any data model is
		/// chosen.
		/// </summary>
		internal SmartCard(ICard card)
		{
            this.card = card;
			card.BeginTransaction();
		}

        /// <summary>
        /// Reading maps the layout's type string to the enum, detecting the data model first if
        /// none is set, and throws UnknownCardTypeException for any other string. Setting it forces
        /// a specific data model; GSC has no case and is rejected.
        /// </summary>
        public Applet Applet
        {
            get
            {
                switch (DataModel.CardLayout.Type)
                {
                    case "PIV":
                        return Applet.PIV;
                    case "CAC":
                        return Applet.CAC;
                    case "TWIC":
                        return Applet.TWIC;
                    default:
                        throw new UnknownCardTypeException("Unknown card type: " + DataModel.CardLayout.Type);
                }
            }
            set
            {
                switch (value)
                {
                    case Applet.PIV:
                        dataModel = DataModelFactory.GetPIVDataModel(card);
                        break;
                    case Applet.CAC:
                        dataModel = DataModelFactory.GetCacDataModel(card);
                        break;
                    case Applet.TWIC:
                        dataModel = DataModelFactory.GetTwicDataModel(card);
                        break;
                    default:
                        throw new UnknownCardTypeException("Unknown card type: " + value);
                }

                // The field already holds the factory's null at this point, so after this
                // exception the next access falls back to automatic detection.
                if (dataModel == null)
                {
                    throw new UnknownCardTypeException("Could not connect to card as " + value);
                }
            }
        }

        /// <summary>
        /// Full names of all elements across all containers, in layout order; Read parses these
        /// names and GetCredential matches them.
        /// </summary>
        public string[] Elements
        {
            get
            {
                List<string> l = new List<string>();

                foreach (Container container in DataModel.CardLayout.Containers)
                {
                    foreach (Element element in container.Elements)
                    {
                        l.Add(DataModel.CardLayout.GetFullElementName(element));
                    }
                }

                return l.ToArray();
            }
        }

        #region ISmartCard Members

        /// <summary>
        /// Without a PIN, the card's own VerifyPin is used, with the argument true only for a PIV
        /// applet whose model does not use the global PIN; because &amp;&amp; stops first, the cast
        /// is reached only for PIV. A returned count of 0 or more throws InvalidPINException, so
        /// the method returns normally only for a negative result (e.g. 2 gives
        /// InvalidPINException(2)).
        /// </summary>
        public void Unlock(string pin)
		{
			int tries;

            try
            {
                tries = (pin == null) ? card.VerifyPin((this.Applet == Applet.PIV) && (!((PivDataModel)DataModel).UseGlobalPin))
                                      : DataModel.Unlock(pin);
            }
            catch (Exception e)
            {
                throw new SmartCardException(e.Message);
            }

			if (tries >= 0)
				throw new InvalidPINException(tries);
		}

		/// <summary>
		/// Splits the full name on dots. Two parts map directly ("CHUID.FASC-N"). With three or
		/// more parts, the first two form the container, as in "X.509 Certificate for PIV
		/// Authentication.Certificate". The exception is a single-character second part: then the
		/// first part is the container and parts two and three form the element, so "A.B.C" gives
		/// container "A" and element "B.C". Parts after the third are ignored.
		/// </summary>
		public ICardElement Read(string elementName)
		{
			string[] path = elementName.Split(new[] { '.' });

			if (path.Length < 2)
				throw new InvalidParameterException("elementName");

			string containerName = path[0];
			string containerElement = path[1];

			//could be a container called X.509 Certificate.
			if (path.Length > 2)
			{
				containerName = path[0] + "." + path[1];
				containerElement = path[2];

				if (path[1].Length == 1)
				{
					containerName = path[0];
					containerElement = path[1] + "." + path[2];
				}
			}

			try
			{
				// Selecting the container changes the shared data model, and that container stays
				// selected after Read returns.
				DataModel.Container = DataModel.CardLayout.GetContainerByName(containerName);
				Element element = DataModel.Container.GetElementByName(containerElement);

				if (element == null)
				{
					throw new Exception("Invalid card element");
				}

				object elementValue = DataModel.GetValue(element);
				ElementType type = ElementType.Empty;

				// Values are classified by runtime type. Cbeff data is replaced by its raw bytes,
				// null stays Empty, and any other type keeps its value under Empty. Every failure,
				// including an unknown element, becomes CardReadException.
				if (elementValue != null)
				{
					if (elementValue is string)
					{
						type = ElementType.String;
					}
					else if (elementValue is byte[])
					{
						type = ElementType.Bytes;
					}
					else if (elementValue is DateTime)
					{
						type = ElementType.DateTime;
					}
					else if (elementValue is Image)
					{
						type = ElementType.Image;
					}
					else if (elementValue is Cbeff)
					{
						type = ElementType.Bytes;
						elementValue = ((Cbeff) elementValue).RawData;
					}
				}

				return new CardElement(elementName, elementValue, type);
			}
			catch (Exception e)
			{
				throw new CardReadException(e.Message);
			}
		}

		/// <summary>
		/// Copies known elements into the credential by exact full name. Elements with a null value
		/// are left out of both Elements and the mapped fields. Fingerprints starts with one empty
		/// array so slot 0 exists even without a fingerprint element, and Status is always Active.
		/// A single read failure aborts the whole call with CardReadException.
		/// </summary>
		public CredentialData GetCredential()
		{
			CredentialData credential = new CredentialData();

			credential.Fingerprints = new[] {new byte[0]};
			credential.Status = CredentialStatus.Active;

			List<CertificateData> certs = new List<CertificateData>();
			List<ElementEntry> elements = new List<ElementEntry>();

			foreach (string element in Elements)
			{
				ICardElement e = Read(element);

				if (e.Value == null)
					continue;

				elements.Add(new ElementEntry(e));

				switch (element)
				{
					case "CHUID.FASC-N":
						credential.CardID = e.Value.ToString();
						break;
					case "CHUID.Expiration Date":
						credential.Expiration = (DateTime)e.Value;
						break;
					case "Printed Information.Name":
						credential.Name = e.Value.ToString();
						break;
					case "Card Holder Facial Image.Image for Visual Verification":
						credential.Photo = (Image)e.Value;
						break;
					case "Card Holder Fingerprints.Fingerprint I":
						credential.Fingerprints[0] = (byte[])e.Value;
						break;
					case "CHUID.Issuer Asymmetric Signature Certificate":
						certs.Add(new CertificateData("CHUID Signature", (byte[])e.Value, true));
						break;
					default:
						// Other elements count as certificates when their name begins with "X.509
						// Certificate" and ends with "Certificate"; all of them are marked
						// required.
						if (element.StartsWith("X.509 Certificate") && element.EndsWith("Certificate"))
						{
							certs.Add(new CertificateData(element, (byte[])e.Value, true));
						}
						break;
				}
			}

			credential.Certificates = certs.ToArray();
			credential.Elements = elements.ToArray();

			return credential;
		}

		/// <summary>
		/// For PIV-based models, rejects an expired card first, then authenticates with the PIV
		/// Authentication certificate. On an ApduException it falls back to the Card Authentication
		/// key, or to a CHUID check when that certificate is absent. Every failure, including
		/// CardExpiredException, is rethrown as NonAuthenticCardException with the original
		/// message, and other models use their own Authenticate.
		/// </summary>
		public void Verify()
		{
			try
			{
                PivDataModel pivDataModel = DataModel as PivDataModel;

                if (pivDataModel != null)
                {
					ICardElement signedDate = Read("CHUID.Expiration Date");

					if ((DateTime)signedDate.Value <= DateTime.Now)
					{
						throw new CardExpiredException("Card expiration date is " + signedDate.Value);
					}

                    if (pivDataModel.AuthenticationCert == null &&
                        !(pivDataModel is TwicDataModel))
                    {
                        pivDataModel.Container = pivDataModel.CardLayout.GetContainerByName("X.509 Certificate for PIV Authentication");
                    }

                    pivDataModel.UsePivAuthCert = true;

                    try
                    {
                        pivDataModel.Authenticate();
                    }
                    catch (ApduException)
                    {
                        //On legacy TWIC C2s, the PIV-AUTH certificate didn't exist, so
                        //we looked at the CHUID instead. Now the TWIC and CAC checks
                        //for TWICs need to use the PIV-Auth certificate, and since those
                        //cards would also support the CARD-AUTH key, we should check PIV-Auth
                        //first and fail to CARD-AUTH
                        pivDataModel.UsePivAuthCert = false;
                        pivDataModel.Container = pivDataModel.CardLayout.GetContainerByName("X.509 Certificate for Card Authentication");

                        //Use the legacy behavior if the card authentication certificate isn't present
                        if (pivDataModel.GetValue(pivDataModel.Container.GetElementByName("Certificate")) == null)
                        {
                            pivDataModel.VerifyChuid();
                        }
                        else
                        {
                            pivDataModel.AuthenticationCert = null;
                            pivDataModel.Authenticate();
                        }
                    }
                }
                else
				    dataModel.Authenticate();
			}
			catch (Exception e)
			{
				throw new NonAuthenticCardException(e.Message);
			}
		}

		/// <summary>
		/// Returns without any check for models that are not PivDataModel.
		/// </summary>
		public void VerifyChuid()
		{
			try
			{
                PivDataModel pivDataModel = DataModel as PivDataModel;

                if (pivDataModel != null)
                    pivDataModel.VerifyChuid();
			}
			catch (Exception e)
			{
				throw new NonAuthenticCardException(e.Message);
			}
		}

		/// <summary>
		/// Passing true selects the Card Authentication key by turning UsePivAuthCert off. The
		/// stored certificate is cleared in both cases, and non-PIV models return without any
		/// check.
		/// </summary>
		public void VerifyCard(bool cardAuthenticationKey)
		{
			try
			{
                PivDataModel pivDataModel = DataModel as PivDataModel;

                if (pivDataModel != null)
                {
                    pivDataModel.UsePivAuthCert = !cardAuthenticationKey;
                    pivDataModel.AuthenticationCert = null;

                    pivDataModel.VerifyCard();
                }
			}
			catch (Exception e)
			{
				throw new NonAuthenticCardException(e.Message);
			}
		}

		/// <summary>
		/// Maps the key identifier to its one-byte PIV key reference and has the card sign the data
		/// through InternalAuthenticate. A non-PIV card and an unknown identifier both throw inside
		/// the try, so both reach the caller as NonAuthenticCardException.
		/// </summary>
		public byte[] SignData(KeyIdentifier keyIdentifier, byte[] data)
		{
			try
			{
                PivDataModel pivDataModel = DataModel as PivDataModel;

                if (pivDataModel == null)
                {
                    throw new ApplicationException("Cannot sign data on non-PIV card.");
                }

                byte keyIdentier;

                switch (keyIdentifier)
                {
                    case KeyIdentifier.PIVAuthentication:
                        keyIdentier = 0x9A;
                        break;
                    case KeyIdentifier.KeyManagement:
                        keyIdentier = 0x9D;
                        break;
                    case KeyIdentifier.DigitalSignature:
			            keyIdentier = 0x9C;
                        break;
                    case KeyIdentifier.CardAuthentication:
                        keyIdentier = 0x9E;
                        break;
                    default:
                        throw new ArgumentException("Invalid key identifier");
                }

                return pivDataModel.InternalAuthenticate(keyIdentier, data);
			}
			catch (Exception e)
			{
				throw new NonAuthenticCardException(e.Message);
			}
		}

        public byte[] ConvertFascn(string fascn)
        {
            return CardIDParser.ConvertToBytes(fascn);
        }

		#endregion

        #region IDisposable Members

        /// <summary>
        /// Releases the card and clears the field, so a second call does nothing; the cached data
        /// model is kept.
        /// </summary>
        public void Dispose()
        {
            if (card != null)
            {
                card.Dispose();
                card = null;
            }
        }

        #endregion

        /// <summary>
        /// Detects the data model on first use. A failed detection is not cached, so each later
        /// access retries before throwing SmartCardException.
        /// </summary>
        private IDataModel DataModel
        {
            get
            {
                if (dataModel == null)
                {
                    dataModel = DataModelFactory.GetDataModel(card, null);
                }

                if (dataModel == null)
                {
                    throw new SmartCardException("Could not determine smart card type");
                }

                return dataModel;
            }
        }
	}
}
